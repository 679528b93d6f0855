Option Strict On
Option Explicit On


Namespace ASP
Public Class emr_printpreview_aspx
    Inherits Global.EMR_PrintPreview

    Private Shared __initialized As Boolean
    Private Shared __stringResource As Object
    Private Shared __fileDependencies As Object

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        Me.AppRelativeVirtualPath = "~/EMR/PrintPreview.aspx"
        If Not __initialized Then
            __stringResource = Me.ReadStringResource()
            Dim dependencies(1) As String
            dependencies(0) = "~/EMR/PrintPreview.aspx"
            dependencies(1) = "~/EMR/PrintPreview.aspx.vb"
            __fileDependencies = GetWrappedFileDependencies(dependencies)
            __initialized = True
        End If
    End Sub

    Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
        Get
            Return False
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControl__control3() As Global.System.Web.UI.HtmlControls.HtmlTitle
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlTitle()
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControl__control4() As Global.System.Web.UI.HtmlControls.HtmlLink
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlLink()
        ctrl.Href = "../CSS/bluestyle.css"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("type", "text/css")
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControl__control5() As Global.System.Web.UI.HtmlControls.HtmlLink
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlLink()
        ctrl.Href = "../CSS/StyleReport.css"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("type", "text/css")
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControl__control6() As Global.System.Web.UI.HtmlControls.HtmlLink
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlLink()
        ctrl.Href = "../CSS/EMRStyle.css"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("type", "text/css")
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControl__control7() As Global.System.Web.UI.HtmlControls.HtmlLink
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlLink()
        ctrl.Href = "../css/EMRPatientRecord.css"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("type", "text/css")
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControl__control8() As Global.System.Web.UI.HtmlControls.HtmlLink
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlLink()
        ctrl.Href = "../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("type", "text/css")
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControl__control9() As Global.System.Web.UI.HtmlControls.HtmlLink
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlLink()
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("rel", "shortcut icon")
        ctrl.Href = "../img/favicon.ico"
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControlstlCustom() As Global.System.Web.UI.HtmlControls.HtmlGenericControl
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlGenericControl("style")
        stlCustom = ctrl
        ctrl.ID = "stlCustom"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("type", "text/css")
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControl__control2() As Global.System.Web.UI.HtmlControls.HtmlHead
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlHead("head")
        Dim titleCtrl As Global.System.Web.UI.HtmlControls.HtmlTitle = __BuildControl__control3()
        Dim link1, link2, link3, link4, link5, link6 As Global.System.Web.UI.HtmlControls.HtmlLink
        Dim styleCtrl As Global.System.Web.UI.HtmlControls.HtmlGenericControl
        Dim parser As Global.System.Web.UI.IParserAccessor = ctrl
        parser.AddParsedSubObject(titleCtrl)
        link1 = __BuildControl__control4()
        parser.AddParsedSubObject(link1)
        link2 = __BuildControl__control5()
        parser.AddParsedSubObject(link2)
        link3 = __BuildControl__control6()
        parser.AddParsedSubObject(link3)
        link4 = __BuildControl__control7()
        parser.AddParsedSubObject(link4)
        link5 = __BuildControl__control8()
        parser.AddParsedSubObject(link5)
        link6 = __BuildControl__control9()
        parser.AddParsedSubObject(link6)
        styleCtrl = __BuildControlstlCustom()
        parser.AddParsedSubObject(styleCtrl)
        ctrl.SetRenderMethodDelegate(New Global.System.Web.UI.RenderMethod(AddressOf __Render__control2))
        Return ctrl
    End Function

    Private Sub __Render__control2(ByVal __w As Global.System.Web.UI.HtmlTextWriter, ByVal parameterContainer As Global.System.Web.UI.Control)
        parameterContainer.Controls(0).RenderControl(__w)
        parameterContainer.Controls(1).RenderControl(__w)
        parameterContainer.Controls(2).RenderControl(__w)
        __w.Write(vbCrLf & "    <script type=""text/javascript"" src=""../jqueryui/js/jquery-1.9.0.js""></script>" & vbCrLf & "    ")
        parameterContainer.Controls(3).RenderControl(__w)
        __w.Write(vbCrLf & "    <script src=""../jqueryui/js/date.js"" type=""text/javascript""></script>" & vbCrLf & "    <script src=""../jqueryui/js/commonScript.js"" type=""text/javascript""></script>" & vbCrLf & "    " & vbCrLf & "    ")
        parameterContainer.Controls(4).RenderControl(__w)
        Me.WriteUTF8ResourceString(__w, 0, 451, True)
        parameterContainer.Controls(5).RenderControl(__w)
        __w.Write(vbCrLf & "    <!-- Fav and touch icons -->" & vbCrLf & "    ")
        parameterContainer.Controls(6).RenderControl(__w)
        __w.Write(vbCrLf & "    <script type=""text/javascript"">" & vbCrLf & "        $(document).ready(function () {" & vbCrLf & vbCrLf & "            $('.LGShadow').removeClass('LGShadow');" & vbCrLf & vbCrLf & "            if ('")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        __w.Write("' == ""EMR_DYNAMICPAGEPRINT"") {" & vbCrLf & "                $('#DivRightCloseButton').show();" & vbCrLf & "            }" & vbCrLf & "            if ('")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        Me.WriteUTF8ResourceString(__w, 451, 417, True)
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        __w.Write("' == 'EMR_DYNAMICPAGEPRINT') {" & vbCrLf & "                $('#imgbtnclose').hide();" & vbCrLf & "            }" & vbCrLf & vbCrLf & "            if ('")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        __w.Write("' == ""CPOEMEDICINESOP"" || '")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        __w.Write("' == ""CPOEMEDICINESIP"" || '")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("DISCPOE")))
        __w.Write("' == ""Y"") {" & vbCrLf & "                $('.TitleDisplay,#imgbtnclose').hide();" & vbCrLf & "            }" & vbCrLf & vbCrLf & "            if ('")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        __w.Write("' == 'PATIENTINFOFROM') {" & vbCrLf & "                if ('")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Hidval")))
        __w.Write("' == ""1"") {" & vbCrLf & "                    $('.TitleDisplay').hide();" & vbCrLf & "                    $('#imgbtnclose').hide();" & vbCrLf & "                }" & vbCrLf & "            }" & vbCrLf & "            if ('")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("mode")))
        __w.Write("' == 'PR') {" & vbCrLf & "                $('#imgbtnclose').hide();" & vbCrLf & "            }" & vbCrLf & vbCrLf & "            if ('")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("PageFrom")))
        __w.Write("' == 'VO') {" & vbCrLf & "                $('#imgbtnclose').hide();" & vbCrLf & "            }" & vbCrLf & "            if ('")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        __w.Write("' == 'PHYSIOTHERAPYREQPREVIEW') {" & vbCrLf & "                $('#imgbtnclose').hide();" & vbCrLf & "            }" & vbCrLf & vbCrLf & "            if ('")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Popup")))
        __w.Write("' == 'Y' || '")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("EntryFrom")))
        Me.WriteUTF8ResourceString(__w, 868, 303, True)
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        Me.WriteUTF8ResourceString(__w, 1171, 278, True)
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        Me.WriteUTF8ResourceString(__w, 1449, 274, True)
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        Me.WriteUTF8ResourceString(__w, 1723, 279, True)
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        Me.WriteUTF8ResourceString(__w, 2002, 277, True)
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("from")))
        Me.WriteUTF8ResourceString(__w, 2279, 298, True)
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        __w.Write("' == ""PATIENTINFOFROM"") {" & vbCrLf & "                    window.parent.$(""#btnDialogClose"").click();" & vbCrLf & "                    if ('")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Hidval")))
        __w.Write("' === 1) {" & vbCrLf & vbCrLf & "                    }" & vbCrLf & vbCrLf & "                }" & vbCrLf & "                else if ('")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        __w.Write("' == ""PHYSIOTHERAPYPREVIEW"" || '")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        __w.Write("' == ""PHYSIOTHERAPYPREVRESULTS"") {" & vbCrLf & "                    window.parent.$(""#btnDiagClose"").click();" & vbCrLf & vbCrLf & vbCrLf & "                }" & vbCrLf & vbCrLf & "                else if ('")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        Me.WriteUTF8ResourceString(__w, 2577, 285, True)
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        Me.WriteUTF8ResourceString(__w, 2862, 287, True)
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        Me.WriteUTF8ResourceString(__w, 3149, 286, True)
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        Me.WriteUTF8ResourceString(__w, 3435, 313, True)
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        __w.Write("' == ""CPOEMEDICINESOP"" || '")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("Page")))
        Me.WriteUTF8ResourceString(__w, 3748, 2005, True)
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("type")))
        Me.WriteUTF8ResourceString(__w, 5753, 1090, True)
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("ArSlno")))
        __w.Write("';" & vbCrLf & "            paramData.PtNo = '")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("pt_no")))
        __w.Write("';" & vbCrLf & "            paramData.visitNo = '")
        __w.Write(Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("VisitNo")))
        Me.WriteUTF8ResourceString(__w, 6843, 6518, True)
        parameterContainer.Controls(7).RenderControl(__w)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControlspTitle() As Global.System.Web.UI.HtmlControls.HtmlGenericControl
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlGenericControl("span")
        spTitle = ctrl
        ctrl.ID = "spTitle"
        Dim parser As Global.System.Web.UI.IParserAccessor = ctrl
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl("Print Preview"))
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControldivtitle() As Global.System.Web.UI.HtmlControls.HtmlGenericControl
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlGenericControl("div")
        divtitle = ctrl
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("class", "TitleDisplay")
        ctrl.ID = "divtitle"
        Dim titleSpan As Global.System.Web.UI.HtmlControls.HtmlGenericControl = __BuildControlspTitle()
        Dim parser As Global.System.Web.UI.IParserAccessor = ctrl
        parser.AddParsedSubObject(titleSpan)
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(13361, 383, True))
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControlimgPrint() As Global.System.Web.UI.HtmlControls.HtmlImage
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlImage()
        imgPrint = ctrl
        ctrl.Src = "../Img/Icon_Print.jpg"
        ctrl.Alt = "Print"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("title", "Print Report [Alt+P]")
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("style", "border: none;cursor:pointer;")
        ctrl.ID = "imgPrint"
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControlimgPrintCertificate() As Global.System.Web.UI.HtmlControls.HtmlImage
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlImage()
        imgPrintCertificate = ctrl
        ctrl.Src = "../Img/Icon_Print.jpg"
        ctrl.Alt = "Print"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("title", "Print Report")
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("style", "border: none;cursor:pointer;" & vbCrLf & "                display: none;")
        ctrl.ID = "imgPrintCertificate"
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControllblInvestOn() As Global.System.Web.UI.HtmlControls.HtmlGenericControl
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlGenericControl("label")
        lblInvestOn = ctrl
        ctrl.ID = "lblInvestOn"
        Dim parser As Global.System.Web.UI.IParserAccessor = ctrl
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "                "))
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControllblFrom() As Global.System.Web.UI.HtmlControls.HtmlGenericControl
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlGenericControl("label")
        lblFrom = ctrl
        ctrl.ID = "lblFrom"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("style", "font-weight: bold; color: rgb(23, 133, 230);")
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControllblInvgstTo() As Global.System.Web.UI.HtmlControls.HtmlGenericControl
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlGenericControl("label")
        lblInvgstTo = ctrl
        ctrl.ID = "lblInvgstTo"
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControllblTo() As Global.System.Web.UI.HtmlControls.HtmlGenericControl
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlGenericControl("label")
        lblTo = ctrl
        ctrl.ID = "lblTo"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("style", "font-weight: bold; color: rgb(23, 133, 230);")
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControltxtFrom() As Global.System.Web.UI.HtmlControls.HtmlInputText
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlInputText()
        txtFrom = ctrl
        ctrl.ID = "txtFrom"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("type", "text")
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControltxtTo() As Global.System.Web.UI.HtmlControls.HtmlInputText
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlInputText()
        txtTo = ctrl
        ctrl.ID = "txtTo"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("type", "text")
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControldivPeriod() As Global.System.Web.UI.HtmlControls.HtmlGenericControl
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlGenericControl("div")
        divPeriod = ctrl
        ctrl.ID = "divPeriod"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("style", "margin-top: 17px; height: 20px; background-color: rgb(236, 236, 236);" & vbCrLf & "            padding: 7px; font-size: 16px;")
        Dim investOnLabel, fromLabel, investToLabel, toLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
        Dim fromText, toText As Global.System.Web.UI.HtmlControls.HtmlInputText
        Dim parser As Global.System.Web.UI.IParserAccessor = ctrl
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "            <label style=""vertical-align: super;"">" & vbCrLf & "                Doctor's Orders" & vbCrLf & "                "))
        investOnLabel = __BuildControllblInvestOn()
        parser.AddParsedSubObject(investOnLabel)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "                &nbsp;"))
        fromLabel = __BuildControllblFrom()
        parser.AddParsedSubObject(fromLabel)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "                &nbsp;"))
        investToLabel = __BuildControllblInvgstTo()
        parser.AddParsedSubObject(investToLabel)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl("&nbsp;"))
        toLabel = __BuildControllblTo()
        parser.AddParsedSubObject(toLabel)
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(13744, 430, True))
        fromText = __BuildControltxtFrom()
        parser.AddParsedSubObject(fromText)
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(14174, 259, True))
        toText = __BuildControltxtTo()
        parser.AddParsedSubObject(toText)
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(14433, 428, True))
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControlgrdList() As Global.System.Web.UI.WebControls.GridView
        Dim ctrl As New Global.System.Web.UI.WebControls.GridView()
        grdList = ctrl
        ctrl.ApplyStyleSheetSkin(Me)
        ctrl.ID = "grdList"
        ctrl.CssClass = "CommonTable"
        ctrl.AutoGenerateColumns = False
        ctrl.GridLines = Global.System.Web.UI.WebControls.GridLines.None
        ctrl.Width = New Global.System.Web.UI.WebControls.Unit(100.0R, Global.System.Web.UI.WebControls.UnitType.Percentage)
        ctrl.EmptyDataRowStyle.HorizontalAlign = Global.System.Web.UI.WebControls.HorizontalAlign.Center
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControlPrintAreaDiv() As Global.System.Web.UI.HtmlControls.HtmlGenericControl
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlGenericControl("div")
        PrintAreaDiv = ctrl
        ctrl.ID = "PrintAreaDiv"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("style", "display: block")
        Dim grid As Global.System.Web.UI.WebControls.GridView
        Dim parser As Global.System.Web.UI.IParserAccessor = ctrl
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "            "))
        grid = __BuildControlgrdList()
        parser.AddParsedSubObject(grid)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "        "))
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControlbtSort() As Global.System.Web.UI.HtmlControls.HtmlInputButton
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlInputButton()
        btSort = ctrl
        ctrl.ID = "btSort"
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("type", "button")
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("style", "display: none")
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControlhidFdte() As Global.System.Web.UI.HtmlControls.HtmlInputHidden
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlInputHidden()
        hidFdte = ctrl
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("type", "hidden")
        ctrl.ID = "hidFdte"
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControlhidTdte() As Global.System.Web.UI.HtmlControls.HtmlInputHidden
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlInputHidden()
        hidTdte = ctrl
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("type", "hidden")
        ctrl.ID = "hidTdte"
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControlhidOpnKey() As Global.System.Web.UI.HtmlControls.HtmlInputHidden
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlInputHidden()
        hidOpnKey = ctrl
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("type", "hidden")
        ctrl.ID = "hidOpnKey"
        ctrl.Value = "0"
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControlhiduserRights() As Global.System.Web.UI.HtmlControls.HtmlInputHidden
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlInputHidden()
        hiduserRights = ctrl
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("type", "hidden")
        ctrl.ID = "hiduserRights"
        ctrl.Value = ""
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControlhdnPatEmail() As Global.System.Web.UI.HtmlControls.HtmlInputHidden
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlInputHidden()
        hdnPatEmail = ctrl
        CType(ctrl, Global.System.Web.UI.IAttributeAccessor).SetAttribute("type", "hidden")
        ctrl.ID = "hdnPatEmail"
        ctrl.Value = ""
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControlfrmPrintPreview() As Global.System.Web.UI.HtmlControls.HtmlForm
        Dim ctrl As New Global.System.Web.UI.HtmlControls.HtmlForm()
        frmPrintPreview = ctrl
        ctrl.ID = "frmPrintPreview"
        Dim titleDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
        Dim userRightsHidden, patEmailHidden As Global.System.Web.UI.HtmlControls.HtmlInputHidden
        Dim printImage, printCertificateImage As Global.System.Web.UI.HtmlControls.HtmlImage
        Dim periodDiv, printAreaDivCtrl As Global.System.Web.UI.HtmlControls.HtmlGenericControl
        Dim sortButton As Global.System.Web.UI.HtmlControls.HtmlInputButton
        Dim fromDateHidden, toDateHidden, openKeyHidden As Global.System.Web.UI.HtmlControls.HtmlInputHidden
        Dim parser As Global.System.Web.UI.IParserAccessor = ctrl
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "    "))
        titleDiv = __BuildControldivtitle()
        parser.AddParsedSubObject(titleDiv)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "    <div id=""PGBorder"" style="""">" & vbCrLf & "        <div id=""divTools"" class=""tblReportTools"" style=""vertical-align: middle;right: 5px; top: 40px; position: fixed;    z-index: 1000;"">" & vbCrLf & "            <a href=""javascript:window.print();"">" & vbCrLf & "                "))
        printImage = __BuildControlimgPrint()
        parser.AddParsedSubObject(printImage)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl("</a>" & vbCrLf & "            " & vbCrLf & "            "))
        printCertificateImage = __BuildControlimgPrintCertificate()
        parser.AddParsedSubObject(printCertificateImage)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "            <img id=""imgbtnclose"" alt=""Close"" title=""Close [Alt+O]"" src=""../img/Icon_Close.jpg"" style=""border: none;cursor:pointer;""" & vbCrLf & "                onclick="""" />" & vbCrLf & "        </div>" & vbCrLf & "        "))
        periodDiv = __BuildControldivPeriod()
        parser.AddParsedSubObject(periodDiv)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "        "))
        printAreaDivCtrl = __BuildControlPrintAreaDiv()
        parser.AddParsedSubObject(printAreaDivCtrl)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "        "))
        sortButton = __BuildControlbtSort()
        parser.AddParsedSubObject(sortButton)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "        "))
        fromDateHidden = __BuildControlhidFdte()
        parser.AddParsedSubObject(fromDateHidden)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "        "))
        toDateHidden = __BuildControlhidTdte()
        parser.AddParsedSubObject(toDateHidden)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "        "))
        openKeyHidden = __BuildControlhidOpnKey()
        parser.AddParsedSubObject(openKeyHidden)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "        "))
        userRightsHidden = __BuildControlhiduserRights()
        parser.AddParsedSubObject(userRightsHidden)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "        "))
        patEmailHidden = __BuildControlhdnPatEmail()
        parser.AddParsedSubObject(patEmailHidden)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "    </div>" & vbCrLf & "    "))
        Return ctrl
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub __BuildControlTree(ByVal __ctrl As emr_printpreview_aspx)
        InitializeCulture()
        Dim headCtrl As Global.System.Web.UI.HtmlControls.HtmlHead
        Dim formCtrl As Global.System.Web.UI.HtmlControls.HtmlForm
        Dim parser As Global.System.Web.UI.IParserAccessor = __ctrl
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
        headCtrl = __BuildControl__control2()
        parser.AddParsedSubObject(headCtrl)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
        formCtrl = __BuildControlfrmPrintPreview()
        parser.AddParsedSubObject(formCtrl)
        parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        Me.SetStringResourcePointer(__stringResource, 0)
        __BuildControlTree(Me)
        Me.AddWrappedFileDependencies(__fileDependencies)
        Me.Request.ValidateInput()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Overrides Function GetTypeHashCode() As Integer
        Return -336885168
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Overrides Sub ProcessRequest(ByVal context As Global.System.Web.HttpContext)
        MyBase.ProcessRequest(context)
    End Sub
End Class
End Namespace
