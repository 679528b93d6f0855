Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Drawing
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports SautinSoft

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "DynamicPageGen"

    ''' <summary>
    ''' Builds the print view of a dynamically generated EMR page from query-string values. It loads
    ''' the DynamicPageGenPrint.html template and fills the hospital, patient, heading and user
    ''' placeholders. It then asks EMRIPDynamicPageGenerationBLL for the page body and sets the
    ''' inpatient, patient-detail and signature display placeholders. The result is written to
    ''' PrintAreaDiv.
    ''' </summary>
    Private Sub LoadEmrDynamicPagePrint()
        Dim objgen As New GenFunction
        Dim buff As String = ""
        Try
            Dim PageType As String = Request("PAGETYPE")
            Dim FileName As String = ""
            Dim reader As System.IO.StreamReader
            Dim doccode As String = ""
            Dim edn_slno As String
            Dim PTNo As String = Request("PT_NO")
            Dim PageFor As String = Request("PageFor")
            Dim IpNo As String = Request("IPNO")
            Dim PN As String = Request("PAGENAME")
            Dim OPK As String = Request("OPNKEY")
            Dim IcnSlno As String = Request("ICNSLNO")
            Dim VSlno As String = Request("VSCSLNO")

            Dim VisitSlno As String
            Dim Cmodule As String
            Dim AdmitDate As String = Request("AdmitDate")
            Dim FromDate As String = Request("FrmDate")
            Dim ToDate As String = Request("ToDate")
            Dim sMode As String = Request("PageAction")
            Dim blnLoadData As Boolean = True

            Dim UserName As String = ""
            Dim EntDate As String = ""
            Dim ProcDate As String = ""

            Dim PriorOpnKey As String = ""
            Dim PriorIcnSlno As String = ""

            ' A non-blank PriorOpnKey or PriorIcnSlno switches blnLoadData to False, which is
            ' passed to LoadHTMLForDynamicPagePrint together with the prior keys.
            If Not IsNothing(Request.QueryString("PriorOpnKey")) Then
                PriorOpnKey = Request.QueryString("PriorOpnKey")
                If PriorOpnKey.Trim.Length > 0 Then
                    blnLoadData = False
                End If
            End If

            If Not IsNothing(Request.QueryString("DOCODE")) Then
                doccode = Request.QueryString("DOCODE")
            End If
            If Not IsNothing(Request.QueryString("UserName")) Then
                UserName = Request.QueryString("UserName")
            End If
            If Not IsNothing(Request.QueryString("EntDate")) Then
                EntDate = Request.QueryString("EntDate")
            End If
            If Not IsNothing(Request.QueryString("PriorIcnSlno")) Then
                PriorIcnSlno = Request.QueryString("PriorIcnSlno")
                If PriorIcnSlno.Trim.Length > 0 Then
                    blnLoadData = False
                End If
            End If

            ' The heading, entry date and user name come straight from the request and are
            ' HTML-encoded before they go into the template.
            Me.spTitle.InnerText = PN & " Print Preview"
            Dim PathName As String = Server.MapPath("~") & "\html\"
            Dim FileInf As New System.IO.FileInfo(PathName & "DynamicPageGenPrint.html")
            reader = FileInf.OpenText
            buff = Server.HtmlDecode(reader.ReadToEnd())
            reader.Close()
            objgen.HospitalInformation(buff, "")
            ' Patient placeholders are filled only when a patient number is supplied.
            If PTNo.Trim.Length > 0 Then
                PatientDetails(buff)
            End If
            buff = buff.Replace("[Heading]", Server.HtmlEncode(PN))
            buff = buff.Replace("[UserDateTime]", Server.HtmlEncode(EntDate) & " &nbsp By " & Server.HtmlEncode(UserName))
            Dim pDto As New EMRIPDynamicPageGenerationDto
            pDto.EdnType = PageType
            pDto.DoctorCode = doccode
            pDto.PtNo = PTNo
            pDto.IcnSlno = IcnSlno
            ' DFC_SLNO is given the same value as IcnSlno.
            pDto.DFC_SLNO = IcnSlno
            pDto.OpnKey = OPK
            ' PageFor picks the record kind: IP keeps the IP number, OP keeps the visit number,
            ' and any other value marks the DTO as "OR" without setting either.
            If PageFor = "IP" Then 'For Inpatient
                pDto.IpNo = IpNo
                pDto.OPIP = "IP"
                pDto.VisitSlNo = ""
            ElseIf PageFor = "OP" Then 'For OP
                pDto.IpNo = ""
                pDto.OPIP = "OP"
                pDto.VisitSlNo = VSlno
            Else
                pDto.OPIP = "OR"
            End If
            ' FormAction defaults to "Consultation" when PageAction is absent or empty. This
            ' default does not reach sMode, so in that case the signature block below stays
            ' hidden.
            If Len(Request("PageAction")) > 0 Then
                pDto.FormAction = Request("PageAction")
            Else
                pDto.FormAction = "Consultation"
            End If

            ' Cmodule is read into edn_slno and passed on as CModule.
            edn_slno = Request("Cmodule")
            pDto.CModule = edn_slno
            pDto.AdmitDate = AdmitDate
            pDto.FromDate = FromDate
            pDto.ToDate = ToDate
            pDto.PriorOpnKey = PriorOpnKey
            pDto.PriorIcnSlno = PriorIcnSlno

            Dim oBLL As New EMRIPDynamicPageGenerationBLL
            Dim strHtml As String = ""
            strHtml = oBLL.LoadHTMLForDynamicPagePrint(pDto, Nothing, blnLoadData, "")

            ' The generated body replaces [Details] before the inpatient placeholders are handled.
            buff = buff.Replace("[Details]", strHtml)

            ' For inpatients, the admission header row is shown only when both the patient's IP
            ' details and the admission data contain a row for this IP number; every other path
            ' replaces [Ipdisplay] with "none".
            If PageFor = "IP" Then 'For Inpatient
                Dim dtIP As New DataTable
                Dim ipBLL As New PatientBLL
                dtIP = ipBLL.GetPatientIPDetails(PTNo)
                If dtIP.Rows.Count > 0 Then
                    If dtIP.Select("IP_NO='" & IpNo & "'", "").Length > 0 Then
                        dtIP = dtIP.Select("IP_NO='" & IpNo & "'", "").CopyToDataTable
                        Dim dt As New DataTable
                        Dim objIpAdmBLL As New IPAdmissionBLL
                        dt = objIpAdmBLL.Getdata(PTNo, "")
                        If dt.Select("IP_NO='" & IpNo & "'").Length > 0 Then
                            dt = dt.Select("IP_NO='" & IpNo & "'").CopyToDataTable
                            buff = buff.Replace("[Ipno]", Server.HtmlEncode(IpNo))
                            ' The admission date comes from the IP details row and the ward and
                            ' bed from the admission data row, with nulls shown as empty.
                            buff = buff.Replace("[AdmitDate]", objgen.GetDateString(CDate(dtIP.Rows(0)("IPD_DATE")), "dd/MM/yyyy"))
                            buff = buff.Replace("[Ipdisplay]", "table-row")
                            If dt.Rows.Count > 0 Then
                                buff = buff.Replace("[Ward]", IIf(IsDBNull(dt.Rows(0)("nsc_desc")) = True, "", dt.Rows(0)("nsc_desc")))
                                buff = buff.Replace("[Bed]", IIf(IsDBNull(dt.Rows(0)("BDC_NO")) = True, "", dt.Rows(0)("BDC_NO")))
                            Else
                                buff = buff.Replace("[Ipdisplay]", "none")
                            End If
                        Else
                            buff = buff.Replace("[Ipdisplay]", "none")
                        End If
                    Else
                        buff = buff.Replace("[Ipdisplay]", "none")
                    End If
                Else
                    buff = buff.Replace("[Ipdisplay]", "none")
                End If
                ' The patient detail row is shown for IP and OP pages and hidden for any other
                ' PageFor.
                buff = buff.Replace("[DisplayPatientDetl]", "table-row;")
            ElseIf PageFor = "OP" Then 'For OP
                buff = buff.Replace("[Ipdisplay]", "none")
                buff = buff.Replace("[DisplayPatientDetl]", "table-row;")
            Else
                buff = buff.Replace("[Ipdisplay]", "none")
                buff = buff.Replace("[DisplayPatientDetl]", "none")
            End If

            ' The signature area appears only when PageAction is exactly "Consultation".
            If sMode = "Consultation" Then
                buff = buff.Replace("[SignDisplay]", "block")
            Else
                buff = buff.Replace("[SignDisplay]", "none")
            End If

            buff = buff.Replace("[PrintDate]", objgen.GetDateString(DateTime.Now, "dd/MM/yyyy hh:mm:ss tt"))
            Me.PrintAreaDiv.InnerHtml = buff
        Catch ex As Exception
            ' On failure the error is logged and the client is shown a generic load error;
            ' PrintAreaDiv is not updated.
            objgen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            objgen.RunScript(Me, "ShowError('Error','Failed To Load Data ')", True)
        End Try
    End Sub

    ''' <summary>
    ''' Produces a comma-terminated list of "container|last" pairs, one for each NEWDIV or
    ''' JUMPCHECKBOX row that has descendants. Here "last" is the EDN_SLNO of the container's
    ''' deepest last descendant. Example: container 5 whose last child is 7, where 7's last child is
    ''' 9, yields "5|9,". Containers without children are left out, and a null table gives "".
    ''' </summary>
    Function GetDivClosing(_dtData As DataTable) As String
        Dim strCntr As String = ""
        Dim MaxSLNo As String = ""
        Dim ChildSlNoList As String = ""
        If Not IsNothing(_dtData) Then
            For i As Int32 = 0 To _dtData.Rows.Count - 1
                If (Not IsDBNull(_dtData.Rows(i)("EDC_CONTROLTYPE"))) AndAlso (_dtData.Rows(i)("EDC_CONTROLTYPE") = "NEWDIV" Or _dtData.Rows(i)("EDC_CONTROLTYPE") = "JUMPCHECKBOX") Then
                    strCntr = _dtData.Rows(i)("EDN_SLNO").ToString()
                    MaxSLNo = getLastElementForCLosing(_dtData, strCntr)
                    If (strCntr.Trim <> MaxSLNo.Trim) Then
                        ChildSlNoList += strCntr.Trim & "|" & MaxSLNo.Trim & ","
                    End If
                End If
            Next
            Return ChildSlNoList
        End If
        Return ChildSlNoList
    End Function
    ''' <summary>
    ''' Follows the last child row (by EDN_PARENTSLNO) repeatedly until it reaches a row with no
    ''' children and returns that row's EDN_SLNO; a row with no children returns its own id. The id
    ''' goes into the filter unquoted, so it must be numeric, and parent links must not form a cycle
    ''' or the recursion never ends.
    ''' </summary>
    Private Function getLastElementForCLosing(_dtData As DataTable, CntrId As String) As String
        If (Not IsNothing(_dtData)) Then
            Dim _drSet As DataRow
            _drSet = _dtData.Select("EDN_PARENTSLNO=" & CntrId, "").LastOrDefault

            If (Not IsNothing(_drSet) AndAlso Not IsDBNull(_drSet("EDN_SLNO"))) Then
                CntrId = _drSet("EDN_SLNO")
                If getLastElementForCLosing(_dtData, CntrId) <> "" Then
                    Return getLastElementForCLosing(_dtData, CntrId)
                Else
                    Return CntrId
                End If
            Else : Return CntrId
            End If

        End If
        Return CntrId
    End Function

    ''' <summary>
    ''' Returns the ICC_DATA saved for the first row whose EDN_SLNO equals CntrId, or "" when the
    ''' table is null, no row matches or the value is null.
    ''' </summary>
    Function GetSavedDataForControl(_dtData As DataTable, CntrId As String) As String
        If (Not IsNothing(_dtData)) Then
            Dim _drSet As DataRow
            _drSet = _dtData.Select("EDN_SLNO=" & CntrId, "").FirstOrDefault
            If (Not IsNothing(_drSet)) Then
                If IsDBNull(_drSet("ICC_DATA")) Then
                    Return ""
                Else : Return _drSet("ICC_DATA")
                End If
            Else : Return ""
            End If
        End If
        Return ""
    End Function
#End Region

#Region "PatientDetails"
    ''' <summary>
    ''' Builds the patient information slip: loads PatientSlip.html, fills the patient and hospital
    ''' placeholders, renders an insurance grid into a string and substitutes it for [Details].
    ''' </summary>
    Private Sub LoadPatientDetails()
        Dim objInsBLL As New InsuranceBLL
        Dim objPatBLL As New PatientBLL
        Dim dt As New DataTable
        Dim strHtml As String = ""
        Dim objGen As New GenFunction

        Try
            Me.spTitle.InnerText = "Patient Information"
            Dim PathName As String = Server.MapPath("~") & "\html\"
            Dim FileInf As New System.IO.FileInfo(PathName & "PatientSlip.html")
            Dim reader As System.IO.StreamReader
            reader = FileInf.OpenText
            strHtml = Server.HtmlDecode(reader.ReadToEnd())
            reader.Close()

            PatientDetails(strHtml)
            ' Hospital information is filled only when PT_NO is non-empty, whereas patient details
            ' are filled unconditionally.
            If Request("PT_NO") <> "" Then
                objGen.HospitalInformation(strHtml, "")
            End If

            Dim stringWriter As New System.IO.StringWriter()
            Dim htmlTextWriter As New HtmlTextWriter(stringWriter)

            ' When the ValidIns query flag is present, False is passed to GetInsurances instead of
            ' True; the patient number comes from PT_NO or, when that is missing, from ViewState.
            If Not IsNothing(Request.QueryString("ValidIns")) Then
                If Not IsNothing(Request("PT_NO")) Then
                    dt = objInsBLL.GetInsurances(Request("PT_NO"), False)
                Else
                    dt = objInsBLL.GetInsurances(ViewState("PatientNo"), False)
                End If
            Else
                If Not IsNothing(Request("PT_NO")) Then
                    dt = objInsBLL.GetInsurances(Request("PT_NO"), True)
                Else
                    dt = objInsBLL.GetInsurances(ViewState("PatientNo"), True)
                End If
            End If
            dt.Columns.Add("Serial")
            dt.Columns.Add("Status")
            Dim i As Integer = 0
            ' Serial numbers follow descending expiry date, matching the sort of the DataView
            ' bound below, so serial 1 is the top row.
            For Each dr As DataRow In dt.Select("", "TODATE DESC")
                i += 1
                dr("Serial") = i
                ' A policy is Active when its TODATE is today or later; a missing TODATE is
                ' treated as yesterday, so such policies always show Expired.
                dr("Status") = IIf(IsDBNull(dr("TODATE")) = False, dr("TODATE"), Date.Today.AddDays(-1)) >= Date.Today
                dr("Status") = IIf(dr("Status") = True, "Active", "Expired")
            Next

            grdList.EmptyDataText = "No Insurance details Found"
            grdList.ShowHeaderWhenEmpty = True

            grdList.Columns.Add(CreateBoundField("Serial", "Sl#", "", HorizontalAlign.Left, True))
            grdList.Columns.Add(CreateBoundField("INSURANCENAME", "Insurance Name", "", HorizontalAlign.Left, True))
            grdList.Columns.Add(CreateBoundField("POLICYNAME", "Policy Name", "", HorizontalAlign.Left, True))
            grdList.Columns.Add(CreateBoundField("FROMDATE", "Start Date", "{0:dd/MM/yyyy}", HorizontalAlign.Left, True))
            grdList.Columns.Add(CreateBoundField("TODATE", "Expiry Date", "{0:dd/MM/yyyy}", HorizontalAlign.Left, True))
            grdList.Columns.Add(CreateBoundField("POLICYNUMBER", "Policy/Card No", "", HorizontalAlign.Left, True))
            grdList.Columns.Add(CreateBoundField("Status", "Status", "", HorizontalAlign.Left, True))

            ' The grid is bound to a view sorted the same way and rendered into a string writer
            ' rather than the page, so its HTML can be placed into the template.
            Dim dv As New DataView(dt)
            dv.Sort = "TODATE DESC"
            grdList.DataSource = dv
            grdList.DataBind()
            grdList.RenderControl(htmlTextWriter)

            strHtml = strHtml.Replace("[Details]", stringWriter.ToString)

            Me.PrintAreaDiv.InnerHtml = strHtml
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            objGen.RunScript(Me, "ShowError('Error','Failed To Load Data ')", True)
        End Try
    End Sub

#End Region

End Class
