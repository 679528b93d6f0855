Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.UI.WebControls
Imports System.Text
Imports System.Reflection
Imports System.Data.Common
Imports Cylaza.Mediware.PdfGenerator


Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "Private Function GetChart(ByVal sChartType As String, ByVal sWidth As String, ByVal sHeight As String, ByVal sDivId As String, ByVal sXml As String) As String"
    '-------------------------------------------------------------
    '''<summary>
    ''' Display a flash chart 
    '''</summary>    
    '''<returns>chart string</returns>
    Private Function GetChart(ByVal sChartType As String, _
                              ByVal sWidth As String, _
                              ByVal sHeight As String, _
                              ByVal sDivId As String, _
                              ByVal sXml As String) As String
        '-------------------------------------------------------------
        '**********************************
        ' Initialise 
        '**********************************
        Dim sHTML As String = ""
        ' Builds a client-side script block. It forces the JavaScript renderer and disposes any
        ' chart already registered under the fixed id ChartId_flash, so a repeat call does not
        ' leave two charts with one id. It then creates the new chart and renders it into sDivId.
        ' Every argument is inserted as it is, so each value must already be valid inside the
        ' quoted JavaScript literal it lands in.
        sHTML = "<script type='text/javascript'>  "
        sHTML = sHTML + "FusionCharts.setCurrentRenderer('javascript');"
        sHTML = sHTML + "if (FusionCharts('ChartId_flash')) FusionCharts('ChartId_flash').dispose();"
        sHTML = sHTML + "var chart = new FusionCharts('" + sChartType + "', " + "'ChartId_flash', '" + sWidth + "', '" + sHeight + "', '0', '1');"
        ' sXml sits inside a double-quoted JavaScript string, so the chart XML must not contain an
        ' unescaped double quote.
        sHTML = sHTML + "chart.setXMLData( """ + sXml + """ );"
        sHTML = sHTML + "chart.render('" + sDivId + "');"
        sHTML = sHTML + "</script>"

        ' The markup is only returned; the caller decides where the script is emitted.
        GetChart = sHTML
    End Function
#End Region
#Region "Private Sub LoadInformedConsent()"

    ''' <summary>
    ''' Fills the InformedConsent.htm template by replacing bracketed placeholders with request
    ''' values, doctor settings, admission data and consent records, then shows the result in
    ''' PrintAreaDiv. When the template asks for it, the same HTML is also sent as a PDF. Any
    ''' exception, including the one raised for PDF errors, is logged and swallowed, so the page
    ''' still renders and PrintAreaDiv keeps whatever was assigned before the failure.
    ''' </summary>
    Private Sub LoadInformedConsent()
        Dim oInvestigationBLL As New InvestigationBLL
        Dim oDT As New DataTable
        Dim sHtml As String = ""

        Dim sData As String = ""
        Dim sIpNo As String = ""

        Dim isrno1 As String = ""
        Dim isrno2 As String = ""
        Dim isrno3 As String = ""
        Dim isrno4 As String = ""
        Dim isrno5 As String = ""

        Dim stw As StringWriter

        Dim MaxRows As Integer
        Dim sMergeCel As New StringBuilder
        Dim vGetFunction As New GenFunction

        sMergeCel.Append("")

        Dim cnt As Integer = 0
        Dim bProceed As Boolean

        Dim sPdfFormat As String = "N"

        Try
            'Read Printing template html file
            Dim sDirPath As String = Server.MapPath("~") + "\html\"
            ' The template is read from the html folder under the application root; a missing file
            ' raises an exception and the catch block leaves nothing rendered.
            Dim fileInfo As New FileInfo(sDirPath & "InformedConsent.htm")
            Dim reader As StreamReader = fileInfo.OpenText()
            Dim sHospitalHeader As String
            ' The template is HTML-decoded once, before any placeholder is replaced, so values
            ' substituted later are never decoded.
            sHtml = Server.HtmlDecode(reader.ReadToEnd())
            reader.Close()

            'Replace the hospital header for the entire document
            vGetFunction.HospitalInformation(sHtml, "")

            'Replace the patient details header for the entire document
            PatientDetails(sHtml)

            ' PDF output is switched on by the template itself, when it contains the marker text
            ' PDFFORMAT after the header and patient replacements.
            If sHtml.IndexOf("PDFFORMAT") > 0 Then
                sPdfFormat = "Y"
            End If

            Dim oDoctorDto As New DoctorDto
            Dim oDoctorBLL As New DoctorBLL
            Dim oIPConsultBLL As New IPConsultBLL
            Dim oCriteria As New Criteria
            Dim oSettingsBLL As New SettingsBLL
            Dim oHospSettingsDto As New HospitalSettingsDto
            Dim oDoctorSettingsDto As New DoctorSettingsDto

            oHospSettingsDto = oSettingsBLL.GetHospitalSettings()
            ' Doctor settings are looked up by the DoCode query value and supply the consult type
            ' and OPD number placeholders.
            oDoctorSettingsDto = oSettingsBLL.GetDoctorSettings(Request("DoCode"))

            oCriteria.Add("DoCode", "=", Request("DoCode"), "")
            ' ElementAtOrDefault(0) yields Nothing when no doctor matches DoCode, and an empty
            ' DoctorDto then stands in so the replacements below still run against an object.
            oDoctorDto = oDoctorBLL.Retrieve(oCriteria).ElementAtOrDefault(0)
            If oDoctorDto Is Nothing Then oDoctorDto = New DoctorDto
            sHtml = sHtml.Replace("[DoctorName]", oDoctorDto.DocName.ToString)
            sHtml = sHtml.Replace("[DocQualification]", oDoctorDto.DocQualification.ToString)
            sHtml = sHtml.Replace("[Speciality]", oDoctorDto.Speciality.ToString)
            sHtml = sHtml.Replace("[capVisitDate]", "Date")
            ' In VB a Nothing setting compares equal to an empty string, so it also takes the else
            ' branch and the placeholder is cleared rather than left in the printout.
            If oDoctorSettingsDto.DrConsultType <> "" Then
                sHtml = sHtml.Replace("[ConsultType]", oDoctorSettingsDto.DrConsultType)
            Else
                sHtml = sHtml.Replace("[ConsultType]", "")
            End If

            If oDoctorSettingsDto.DirectOPDNumber <> "" Then
                sHtml = sHtml.Replace("[OPDNumber]", oDoctorSettingsDto.DirectOPDNumber)
            Else
                sHtml = sHtml.Replace("[OPDNumber]", "")
            End If

            ' A non-empty IPNo marks an inpatient, and ward and bed then come from that patient's
            ' admissions. Otherwise the visitno value becomes the key for the consent lookup and
            ' the admission placeholders are cleared.
            If Request("IPNo") <> "" Then

                sIpNo = Request("IPNo")

                Dim dtipn As New DataTable
                Dim ipadmissionbll As New IPAdmissionBLL
                dtipn = ipadmissionbll.Getdata(Request("PT_NO"), "")

                ' Doubling single quotes keeps the value inside the DataTable.Select string
                ' literal; for IPNo A'1 the filter becomes IP_NO='A''1'.
                Dim sIpFilter As String = "IP_NO='" + Request("IPNo").Replace("'", "''") + "'"

                ' The length check comes first because CopyToDataTable throws on an empty row
                ' array; only the first matching admission row is used after the copy.
                If dtipn.Select(sIpFilter).Length > 0 Then

                    dtipn = dtipn.Select(sIpFilter).CopyToDataTable

                    ' IPNo is raw request text, so it is HTML-encoded before going into the
                    ' markup.
                    sHtml = sHtml.Replace("[IPNO]", Server.HtmlEncode(Request("IPNo")))
                    ' A DBNull ward or bed value becomes empty text instead of a literal DBNull.
                    sHtml = sHtml.Replace("[Ward]", IIf(IsDBNull(dtipn.Rows(0).Item("nsc_desc")) = True, "", dtipn.Rows(0).Item("nsc_desc")))
                    sHtml = sHtml.Replace("[Bed]", IIf(IsDBNull(dtipn.Rows(0).Item("BDC_NO")) = True, "", dtipn.Rows(0).Item("BDC_NO")))
                Else

                    sHtml = sHtml.Replace("[Ward]", "")
                    sHtml = sHtml.Replace("[Bed]", "")

                End If

            Else

                sIpNo = Request("visitno")

                sHtml = sHtml.Replace("[IPNO]", "")
                sHtml = sHtml.Replace("[Ward]", "")
                sHtml = sHtml.Replace("[Bed]", "")

            End If

            ' The consent is keyed by patient, by the IP or visit number chosen above, by doctor
            ' and by consent code. Val turns the code text into a number: 12abc gives 12, and a
            ' missing value gives 0.
            oDT = oInvestigationBLL.LoadConsent(Request("PT_NO"), sIpNo, Request("docode"), Val(Request("consentcode")))
            ' With no consent row, the treatment, surgeon and surgery-date placeholders are left
            ' in the HTML untouched.
            If oDT.Rows.Count > 0 Then
                ' Appending an empty string turns a DBNull field into empty text, so the
                ' concatenation does not fail.
                sHtml = sHtml.Replace("[Treatment]", oDT.Rows(0).Item("TREATMENT") & "")
                sHtml = sHtml.Replace("[Surgeon]", oDT.Rows(0).Item("doc_name") & "")
                sHtml = sHtml.Replace("[SurgeonCode]", oDT.Rows(0).Item("SURGEON_CODE") & "")
                Dim sSurgDate As String = ""
                If IsDBNull(oDT.Rows(0).Item("SURGERY_DATE")) = False Then
                    ' The surgery date stays empty when DBNull; otherwise it is formatted
                    ' day-first with a 12-hour clock and an AM/PM marker.
                    sSurgDate = vGetFunction.GetDateString(oDT.Rows(0).Item("SURGERY_DATE"), "dd/MM/yyyy hh:mm:ss tt")
                End If
                sHtml = sHtml.Replace("[SurgeryDate]", sSurgDate)
            End If
            Dim dtSurgery As New DataTable
            Dim sSurgery As String = ""
            ' Procedure descriptions are joined with commas and no spaces: rows A, B and C give
            ' A,B,C. No rows give an empty string, which still clears [Surgery] at the replacement
            ' below.
            dtSurgery = oInvestigationBLL.LoadConsentProcedures(Val(Request("consentcode")), Request("Type"))
            If dtSurgery.Rows.Count > 0 Then

                For Each drSurgery As DataRow In dtSurgery.Rows
                    If sSurgery <> "" Then
                        sSurgery = sSurgery + ","
                    End If
                    sSurgery = sSurgery & drSurgery.Item("description")
                Next

            End If
            ' Language M hides the English block; any other value, or none, hides the
            ' [LanguageMal] block, so exactly one language section stays visible.
            If Request("Language") = "M" Then
                sHtml = sHtml.Replace("[LanguageEng]", "display:none;")

            Else
                sHtml = sHtml.Replace("[LanguageMal]", "display:none;")

            End If
            sHtml = sHtml.Replace("[Surgery]", sSurgery)
            ' The preview is assigned before PDF generation, so the page shows the same HTML even
            ' when conversion fails.
            PrintAreaDiv.InnerHtml = sHtml
            If sPdfFormat = "Y" Then
                Dim oPDFGenerator As New PDFGenerator
                oPDFGenerator.SourceHtmlString = sHtml
                Dim sOutPutFileName As String = "InformedConsent_" + Request("pt_no") + ".pdf"
                oPDFGenerator.GenerateAndDownloadPdf(sOutPutFileName, False, False)
                Dim errorMessages As String = oPDFGenerator.ErrorString

                'Check for any errors during PDF conversion process
                If Trim(errorMessages).Length > 0 Then
                    vGetFunction.AddToLogFile(String.Concat("LoadInformedConsent:", errorMessages), Nothing, "", "")
                    Throw New System.Exception(errorMessages)
                End If
            End If

        Catch ex As Exception
            ' The log entry carries the method name, found by reflection, and the raw request URL;
            ' the exception is not rethrown.
            vGetFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub

    ''' <summary>
    ''' Follows the same template flow as LoadInformedConsent, using ReferenceRequest.htm. It also
    ''' adds the requesting doctor code, fills the referral details from the first reference item,
    ''' and names any PDF ConsultationRequest_ followed by pt_no.
    ''' </summary>
    Private Sub LoadReferenceRequest()

        Dim oReferenceBLL As New ReferenceBLL
        Dim oDT As New DataTable
        Dim sHtml As String = ""

        Dim sData As String = ""
        Dim sIpNo As String = ""

        Dim isrno1 As String = ""
        Dim isrno2 As String = ""
        Dim isrno3 As String = ""
        Dim isrno4 As String = ""
        Dim isrno5 As String = ""

        Dim stw As StringWriter

        Dim MaxRows As Integer
        Dim sMergeCel As New StringBuilder
        Dim vGetFunction As New GenFunction

        sMergeCel.Append("")

        Dim cnt As Integer = 0
        Dim bProceed As Boolean

        Dim sPdfFormat As String = "N"

        Dim oDT1 As New DataTable

        Try
            'Read Printing template html file
            Dim sDirPath As String = Server.MapPath("~") + "\html\"
            Dim fileInfo As New FileInfo(sDirPath & "ReferenceRequest.htm")
            Dim reader As StreamReader = fileInfo.OpenText()
            Dim sHospitalHeader As String
            sHtml = Server.HtmlDecode(reader.ReadToEnd())
            reader.Close()

            'Replace the hospital header for the entire document
            vGetFunction.HospitalInformation(sHtml, "")

            'Replace the patient details header for the entire document
            PatientDetails(sHtml)

            If sHtml.IndexOf("PDFFORMAT") > 0 Then
                sPdfFormat = "Y"
            End If

            Dim oDoctorDto As New DoctorDto
            Dim oDoctorBLL As New DoctorBLL
            Dim oIPConsultBLL As New IPConsultBLL
            Dim oCriteria As New Criteria
            Dim oSettingsBLL As New SettingsBLL
            Dim oDoctorSettingsDto As New DoctorSettingsDto

            oDoctorSettingsDto = oSettingsBLL.GetDoctorSettings(Request("DoCode"))

            oCriteria.Add("DoCode", "=", Request("DoCode"), "")
            oDoctorDto = oDoctorBLL.Retrieve(oCriteria).ElementAtOrDefault(0)
            If oDoctorDto Is Nothing Then oDoctorDto = New DoctorDto
            sHtml = sHtml.Replace("[DoctorName]", oDoctorDto.DocName.ToString)
            sHtml = sHtml.Replace("[DocQualification]", oDoctorDto.DocQualification.ToString)
            sHtml = sHtml.Replace("[Speciality]", oDoctorDto.Speciality.ToString)
            sHtml = sHtml.Replace("[capVisitDate]", "Date")
            ' The requesting doctor code comes straight from the query string, so it is
            ' HTML-encoded before insertion.
            sHtml = sHtml.Replace("[ReqDocode]", Server.HtmlEncode(Request("DoCode")))
            If oDoctorSettingsDto.DrConsultType <> "" Then
                sHtml = sHtml.Replace("[ConsultType]", oDoctorSettingsDto.DrConsultType)
            Else
                sHtml = sHtml.Replace("[ConsultType]", "")
            End If

            If oDoctorSettingsDto.DirectOPDNumber <> "" Then
                sHtml = sHtml.Replace("[OPDNumber]", oDoctorSettingsDto.DirectOPDNumber)
            Else
                sHtml = sHtml.Replace("[OPDNumber]", "")
            End If

            Dim swStringWriter As New System.IO.StringWriter
            Dim htmlTw As New System.Web.UI.HtmlTextWriter(swStringWriter)

            oDT.Clear()
            ' No visit-number fallback is taken here because the reference lookup below is not
            ' keyed on an IP or visit number.
            If Request("IPNo") <> "" Then

                Dim dtipn As New DataTable
                Dim ipadmissionbll As New IPAdmissionBLL
                dtipn = ipadmissionbll.Getdata(Request("PT_NO"), "")

                Dim sIpFilter As String = "IP_NO='" + Request("IPNo").Replace("'", "''") + "'"

                If dtipn.Select(sIpFilter).Length > 0 Then

                    dtipn = dtipn.Select(sIpFilter).CopyToDataTable

                    sHtml = sHtml.Replace("[IPNO]", Server.HtmlEncode(Request("IPNo")))
                    sHtml = sHtml.Replace("[Ward]", IIf(IsDBNull(dtipn.Rows(0).Item("nsc_desc")) = True, "", dtipn.Rows(0).Item("nsc_desc")))
                    sHtml = sHtml.Replace("[Bed]", IIf(IsDBNull(dtipn.Rows(0).Item("BDC_NO")) = True, "", dtipn.Rows(0).Item("BDC_NO")))
                Else

                    sHtml = sHtml.Replace("[Ward]", "")
                    sHtml = sHtml.Replace("[Bed]", "")

                End If

            Else

                sHtml = sHtml.Replace("[IPNO]", "")
                sHtml = sHtml.Replace("[Ward]", "")
                sHtml = sHtml.Replace("[Bed]", "")

            End If

            ' Reference items are filtered by patient, doctor, Cmodule and VrqSlno, and only the
            ' first row is used. A Nothing or empty result leaves every referral placeholder
            ' unreplaced.
            oDT = oReferenceBLL.GetReferenceItems(Request("PT_NO"), Request("DOCODE"), Nothing, "",
                                                  Request("Cmodule"), Request("VrqSlno"), "")
            If (oDT IsNot Nothing) AndAlso (oDT.Rows.Count > 0) Then

                ' The requesting side comes from the doctor record loaded above; the referred-to
                ' side comes from the reference row.
                sHtml = sHtml.Replace("[ReqBy]", oDoctorDto.DocName.ToString)
                sHtml = sHtml.Replace("[ReqByDept]", oDoctorDto.DepartmentName.ToString)
                sHtml = sHtml.Replace("[RefTo]", oDT.Rows(0).Item("DOCTORTONAME"))

                sHtml = sHtml.Replace("[RefToDept]", oDT.Rows(0).Item("DocDeptDesc"))

                ' VRC_REQTYPE R, U or E puts a tick (&#10004;) in the matching box and blanks the
                ' other two. Any other code, or DBNull, blanks all three.
                sHtml = sHtml.Replace("[ROUTINE]", IIf((oDT.Rows(0).Item("VRC_REQTYPE") & "") = "R", "<b style='margin-right: 3px;'>&#10004;</b>", ""))
                sHtml = sHtml.Replace("[URGENT]", IIf((oDT.Rows(0).Item("VRC_REQTYPE") & "") = "U", "<b style='margin-right: 3px;'>&#10004;</b>", ""))
                sHtml = sHtml.Replace("[EMERGENCY]", IIf((oDT.Rows(0).Item("VRC_REQTYPE") & "") = "E", "<b style='margin-right: 3px;'>&#10004;</b>", ""))

                ' Remarks are encoded first and line breaks are turned into <br /> afterwards, so
                ' the inserted tags survive. CRLF is handled before lone CR and LF, so a Windows
                ' line end becomes one break, not two.
                sHtml = sHtml.Replace("[REMARKS]", Server.HtmlEncode(oDT.Rows(0).Item("VISITREMARKS").ToString).Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />"))

                ' Both the request date and the referred-to date come from VRD_VISITDATE, and both
                ' times use VREQTODATE as stored.
                sHtml = sHtml.Replace("[ReqDate]", vGetFunction.GetDateString(oDT.Rows(0).Item("VRD_VISITDATE"), "dd/MM/yyyy"))
                sHtml = sHtml.Replace("[ReqTime]", oDT.Rows(0).Item("VREQTODATE"))
                sHtml = sHtml.Replace("[ReqDr]", oDT.Rows(0).Item("DOCTORTONAME"))
                sHtml = sHtml.Replace("[NOTES]", Server.HtmlEncode(oDT.Rows(0).Item("ReplyRemark").ToString).Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />"))

                sMergeCel.Clear()
                sHtml = sHtml.Replace("[ReqToDate]", vGetFunction.GetDateString(oDT.Rows(0).Item("VRD_VISITDATE"), "dd/MM/yyyy"))
                sHtml = sHtml.Replace("[ReqToTime]", oDT.Rows(0).Item("VREQTODATE"))
                sHtml = sHtml.Replace("[ReqToDr]", oDT.Rows(0).Item("DOCTORTONAME"))
                ' The referred-to doctor code is printed only when ReplyRemark is non-empty;
                ' otherwise its placeholder is cleared.
                If oDT.Rows(0).Item("ReplyRemark").ToString <> "" Then
                    sHtml = sHtml.Replace("[ReqToDocode]", oDT.Rows(0).Item("VREQTODOCODE"))
                Else
                    sHtml = sHtml.Replace("[ReqToDocode]", "")
                End If
            End If

            sMergeCel.Clear()

            ' As in the consent path, the preview is set before any PDF attempt.
            PrintAreaDiv.InnerHtml = sHtml
            If sPdfFormat = "Y" Then
                Dim oPDFGenerator As New PDFGenerator
                oPDFGenerator.SourceHtmlString = sHtml
                Dim sOutPutFileName As String = "ConsultationRequest_" + Request("pt_no") + ".pdf"
                oPDFGenerator.GenerateAndDownloadPdf(sOutPutFileName, False, False)
                Dim errorMessages As String = oPDFGenerator.ErrorString

                'Check for any errors during PDF conversion process
                If Trim(errorMessages).Length > 0 Then
                    vGetFunction.AddToLogFile(String.Concat("LoadReferenceRequest:", errorMessages), Nothing, "", "")
                    Throw New System.Exception(errorMessages)
                End If
            End If

        Catch ex As Exception
            ' Failures are logged with the method name and URL, then swallowed, so the page still
            ' loads.
            vGetFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub

#End Region
End Class
