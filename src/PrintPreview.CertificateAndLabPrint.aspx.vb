Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.IO
Imports System.Web.UI
Imports System.Drawing
Imports System.Web
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports System.Globalization
Imports System.Text
Imports Cylaza.Mediware.PdfGenerator
Imports System.Web.HttpContext
Imports System.Web.UI.HtmlControls
Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds an HTML table fragment for one consultation, listing complaints and their history.
    ''' Val turns a non-numeric key into 0. The opening and closing table tags are always written,
    ''' so the result is never empty, even when there are no rows at all.
    ''' </summary>
    Private Function LoadComplaints(ByVal sOpnKey As String) As String

        Dim ClsGenFun As New ClassDbFunctions
        Dim ClsEMR As New EMRItemBLL
        Dim dtEMR As New DataTable
        Dim sbPrint As New StringBuilder
        Dim dtRow As DataRow

        Dim roECh As New OpConsultDto
        Dim OpConsultBLL As New OpConsultBLL

        ' The consultation record is used only as a fallback: its free-text history is printed
        ' when the category "2" load returns no rows.
        roECh = OpConsultBLL.GetOpConsultation(Val(sOpnKey))


        ' Rows from the category "1" load appear under the Complaints heading. The heading and
        ' column titles are written only when at least one such row exists.
        dtEMR = ClsEMR.LoadCompExam(Val(sOpnKey), "1",
                                 "", "", "", "", 0)

        sbPrint.AppendLine(" <table class='TableData' style='width:100%;'>")
        If dtEMR.Rows.Count > 0 Then
            sbPrint.AppendLine("   <tr>")
            sbPrint.AppendLine("   <td colspan='2' class='PrintSubTitle'>Complaints</td>")
            sbPrint.AppendLine("   </tr>")
            sbPrint.AppendLine("    <tr>")
            sbPrint.AppendLine("   <th class='TableHead' style='width:25%;' align='left' >Cheif Complaints</th>")
            sbPrint.AppendLine("   <th class='TableHead' style='width:75%;' align='left'>Remarks</td></th>")
            sbPrint.AppendLine("   </tr>")
        End If
        For Each dtRow In dtEMR.Rows
            ' The duration is added only when Val(Period) is above zero. For example, DESCRIPTION
            ' "Cough", Period 3 and PERIODTYPE Weeks give "Cough (3 Weeks)". A period type that
            ' GetPeriodType does not know gives "Cough (3 )". Database values are HTML-encoded
            ' before they go into the markup.
            sbPrint.AppendLine("<tr><td>" & Server.HtmlEncode(dtRow("DESCRIPTION").ToString()) & " " & IIf(Val(dtRow("Period")) > 0, "(" & Server.HtmlEncode(dtRow("Period").ToString()) & " " & GetPeriodType(dtRow("PERIODTYPE")) & ")", "") & "</td>")
            sbPrint.AppendLine("<td>" & Server.HtmlEncode(dtRow("REMARKS").ToString()) & "</td></tr>")
        Next

        ' dtEMR is reused for the category "2" load; its rows are printed under the History of
        ' Complaints row.
        dtEMR = ClsEMR.LoadCompExam(Val(sOpnKey), "2",
                                 "", "", "", "", 0)
        If dtEMR.Rows.Count > 0 Then
            sbPrint.AppendLine("<tr><td  class='PrintSubTitle'>History of Complaints</td><td>&nbsp;</td></tr>")

        End If

        If dtEMR.Rows.Count > 0 Then
            For Each dtRow In dtEMR.Rows
                sbPrint.AppendLine("<tr><td  align='left'>" & Server.HtmlEncode(dtRow("DESCRIPTION").ToString()) & "</td>")
                sbPrint.AppendLine("<td align='left' >" & Server.HtmlEncode(dtRow("REMARKS").ToString()) & "</td></tr>")
            Next
        Else
            ' The stored history text is used only when there are no history rows and the text is
            ' non-empty. It spans both columns.
            If roECh.HistoryOfComplaints.Length > 0 Then
                sbPrint.AppendLine("<tr><td colspan='2' align='left' >" & roECh.HistoryOfComplaints & "</td></tr>")
            End If
        End If
        sbPrint.AppendLine("</table>")
        LoadComplaints = sbPrint.ToString()


    End Function

    ''' <summary>
    ''' Builds the diagnosis rows for the patient in Request("PT_NO") and the given consultation.
    ''' Unlike LoadComplaints, this returns an empty string when there are no diagnoses, because the
    ''' table tags and the subtitle are written only when rows exist.
    ''' </summary>
    Private Function LoadDiagnosis(ByVal sOpnKey As String) As String

        Dim ClsDiagnosis As New DiagnosisBLL
        Dim dtDiagnosis As New DataTable
        Dim dtRow As DataRow
        Dim sbPrint As New StringBuilder()

        Dim bPrinitPrimary As Boolean = False
        Dim bPrinitSecondary As Boolean = False
        dtDiagnosis = ClsDiagnosis.LoadDiagnosis(Request("PT_NO"), sOpnKey, "", "")
        If dtDiagnosis.Rows.Count > 0 Then
            sbPrint.AppendLine(" <table class='TableData' style='width:100%;'>")
        End If

        If dtDiagnosis.Rows.Count > 0 Then
            sbPrint.AppendLine("<tr ><td  class='PrintSubTitle'>Diagnosis</td><td>&nbsp;</td></tr>")

        End If

        ' Select with an empty filter returns every row, sorted ascending by ICD_LEVEL, so level-1
        ' rows come before level-2 rows.
        For Each dtRow In dtDiagnosis.Select("", "ICD_LEVEL")
            sbPrint.AppendLine("    <tr>")
            ' Every level-1 row is labelled Principal. Only the first level-2 row gets the
            ' Secondary label, through the bPrinitSecondary flag. Any other row gets a blank label
            ' cell. For example, levels 1, 2, 2, 3 print Principal, Secondary, blank, blank.
            If dtRow("ICD_LEVEL") = 2 And Not bPrinitSecondary Then
                bPrinitSecondary = True
                sbPrint.AppendLine("   <td style='width:15%;' >Secondary Diagnosis </td>")
            ElseIf dtRow("ICD_LEVEL") = 1 Then
                sbPrint.AppendLine("   <td>Principal Diagnosis </td>")
            Else
                sbPrint.AppendLine("   <td>&nbsp;</td>")
            End If

            ' The ICD code is shown in bold, followed by a dash and its description.
            sbPrint.AppendLine("<td><b>" & dtRow("ICD_CODE") & "</b> - " & dtRow("ICD_DESC") & "</td></tr>")
        Next
        If dtDiagnosis.Rows.Count > 0 Then

            sbPrint.AppendLine("</table>")
        End If

        LoadDiagnosis = sbPrint.ToString()
    End Function
    ''' <summary>
    ''' Fills an HTML certificate template with patient, hospital, doctor and certificate data. It
    ''' then does one of two things: it emails the result as a PDF and writes only a status token,
    ''' or it shows the result in PrintAreaDiv, optionally also sending it as a PDF download. Any
    ''' exception is logged and swallowed.
    ''' </summary>
    Private Sub LoadCertificate()
        Dim ClsCertificate As New CertificateBLL
        Dim CertificateSettings As New DataTable
        Dim sInnerHtml As String = ""
        Dim roDoctor As New DoctorDto
        Dim ClsDoctor As New DoctorBLL
        Dim oeCriteria As New Criteria
        Dim ClsGenFun As New GenFunction
        Dim bPdfGeneratePDF As String = "N"
        Try
            spTitle.InnerText = "Certificate"

            Dim ilh As FileInfo
            Dim Sinfo As System.IO.StreamReader
            Dim sServerPath As String
            Dim htmlTextWriter As HtmlTextWriter
            Dim stringWriter As System.IO.StringWriter
            Try
                ' Templates are read from the html folder under the application root.
                sServerPath = Server.MapPath("~") & "\html\"
                If Request("Email") = "Y" Then
                    ' For email requests, the mail-specific template is tried first. If opening it
                    ' throws, the plain certificate template is used instead.
                    Try
                        ilh = New FileInfo(sServerPath & "CertificateMail.html")
                        Sinfo = ilh.OpenText
                    Catch ex As Exception
                        ilh = New FileInfo(sServerPath & "Certificate.html")
                        Sinfo = ilh.OpenText
                    End Try
                Else
                    ilh = New FileInfo(sServerPath & "Certificate.html")
                    Sinfo = ilh.OpenText
                End If
                ' The template text is HTML-decoded, so entity-encoded markup in the file becomes
                ' real tags before the bracketed tokens are replaced.
                sInnerHtml = Server.HtmlDecode(Sinfo.ReadToEnd)
                Sinfo.Close()
                PatientDetails(sInnerHtml)
                If Request("PT_NO") <> "" Then
                    ' Hospital details are applied to the template only when a patient number is
                    ' present in the request.
                    ClsGenFun.HospitalInformation(sInnerHtml)
                End If
            Catch ex As Exception
                ' If reading the template fails, the document is reduced to the bare [Details]
                ' token. The later replacement then leaves just the certificate body.
                sInnerHtml = "[Details]"
            End Try
            ' PDF output is turned on by a PDFFORMAT marker in the template or by PrintPDF=Y.
            ' Because IndexOf must be above 0, a marker at the very start of the template does not
            ' count.
            If sInnerHtml.IndexOf("PDFFORMAT") > 0 Or Request("PrintPDF") = "Y" Then
                bPdfGeneratePDF = "Y"
            End If

            stringWriter = New System.IO.StringWriter()
            htmlTextWriter = New HtmlTextWriter(stringWriter)
            ' The doctor is looked up only when DoCode is supplied, and the first match is taken.
            ' Otherwise roDoctor stays a newly constructed DoctorDto.
            If Not Request("DoCode") = "" Then
                oeCriteria.Add("DoCode", "=", Request("DoCode"))
                roDoctor = ClsDoctor.Retrieve(oeCriteria)(0)
            End If
            CertificateSettings = ClsCertificate.LoadCertificate(Request("CertID"))
            ' All substitution, the email path and the on-screen output happen only when the
            ' certificate ID matches a row. With no row, the page keeps its default title and gets
            ' no certificate content.
            If CertificateSettings.Rows.Count > 0 Then
                Dim oeSetDTO As New DoctorSettingsDto
                Dim clsSet As New SettingsBLL
                oeSetDTO = clsSet.GetDoctorSettings(Request("DoCode"))
                sInnerHtml = sInnerHtml.Replace("[ConsultType]", oeSetDTO.DrConsultType)
                sInnerHtml = sInnerHtml.Replace("[Details]", CertificateSettings.Rows(0)("Certificate").ToString.Trim)
                sInnerHtml = sInnerHtml.Replace("[CHEAD]", CertificateSettings.Rows(0)("TemplateName").ToString.Trim)
                ' "Reg No: " is prefixed only when the doctor has a registration number. Otherwise
                ' the token is removed.
                If roDoctor.DocRegNo.ToString() <> "" Then
                    sInnerHtml = sInnerHtml.Replace("[REGISTRATION]", "Reg No: " & roDoctor.DocRegNo.ToString())
                Else
                    sInnerHtml = sInnerHtml.Replace("[REGISTRATION]", "")
                End If


                ' The signature comes from the certificate row's DoctorCode, not from the
                ' request's DoCode.
                If CertificateSettings.Rows(0)("ShowSignature").ToString() = "Y" Then
                    sInnerHtml = sInnerHtml.Replace("[SignDoCode]", CertificateSettings.Rows(0)("DoctorCode").ToString())
                    Dim objDoctorBLL As New DoctorBLL()
                    Dim ibyte As Byte()
                    Dim imgsign As New DataTable()
                    Dim bf As New System.Text.StringBuilder()
                    imgsign = objDoctorBLL.GetDoctorSignature(CertificateSettings.Rows(0)("DoctorCode").ToString())

                    ' Each check must pass for an image to be emitted: a row exists, SIG is not
                    ' DBNull, it has bytes, and IsValidImage accepts them. If any check fails, bf
                    ' stays empty and [Signature] is removed.
                    If imgsign.Rows.Count > 0 Then
                        If Not IsDBNull(imgsign.Rows(0)("SIG")) Then
                            If CType(imgsign.Rows(0)("SIG"), Byte()).Length > 0 Then

                                ibyte = CType(imgsign.Rows(0)("SIG"), Byte())
                                If IsValidImage(ibyte) Then
                                    Dim ms As New MemoryStream(ibyte)
                                    Dim img As New System.Web.UI.HtmlControls.HtmlImage
                                    ' The image bytes are embedded as a base64 data URI, so the
                                    ' signature travels inside the HTML and the generated PDF
                                    ' without a separate image request.
                                    Dim strBase64 As String = "data:image/png;base64," + Convert.ToBase64String(ms.ToArray(), 0, ms.ToArray().Length)
                                    img.Src = strBase64
                                    bf.AppendLine("<img src='" & strBase64 & "'  alt='' />")
                                End If
                            End If
                        End If
                    End If

                    sInnerHtml = sInnerHtml.Replace("[Signature]", bf.ToString())


                Else
                    sInnerHtml = sInnerHtml.Replace("[Signature]", "")
                End If

                ' The email path writes a status token to the response and exits before
                ' PrintAreaDiv is filled. The tokens are CERTINVAILDEMAILID, CERTEMAILERROR or
                ' CERTEMAILSENT. When PatMailID is empty, the PDF is still generated, but nothing
                ' is sent and an empty string is written.
                If Request("Email") = "Y" Then

                    If Request("PatMailID") <> "" Then
                        If Not Regex.IsMatch(Request("PatMailID"), "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$") Then
                            Response.Write("CERTINVAILDEMAILID")
                            Exit Sub
                        End If
                    End If
                    ' The [PoweredBy] footer text is filled only on the email path; the on-screen
                    ' path clears it.
                    sInnerHtml = sInnerHtml.Replace("[PoweredBy]", "Powered By Brarenor")
                    Dim objGenPdf As New PDFGenerator
                    Dim sFileName As String
                    Dim bPDFGen() As Byte
                    Dim strError As String
                    objGenPdf.SourceHtmlString = sInnerHtml
                    sFileName = "Certificate_" & Request("pt_no") & ".pdf"
                    ' The PDF is built in memory. Success is judged by an empty ErrorString rather
                    ' than by the returned bytes.
                    bPDFGen = objGenPdf.GeneratePdfDocumentAsByte(False)
                    strError = objGenPdf.ErrorString

                    If Trim(strError).Length > 0 Then
                        ClsGenFun.AddToLogFile("Certificate PDF : " & strError)
                        Response.Write("CERTEMAILERROR")
                        Exit Sub
                    End If
                    Dim ms As New System.IO.MemoryStream(bPDFGen)
                    Dim strEmail As String
                    strEmail = ""
                    If Request("PatMailID") <> "" Then
                        ' The same filled HTML is used both as the mail body and as the source of
                        ' the attached PDF. The subject carries the patient number.
                        If ClsGenFun.SendAttachedMail(Request("PatMailID"), "Certificate_Patient ID  : " & Request("pt_no"), sInnerHtml.ToString(), "", "", True, ms, sFileName) Then
                            strEmail = "CERTEMAILSENT"
                        Else
                            strEmail = "CERTEMAILERROR"
                        End If
                    End If

                    Response.Write(strEmail)

                    Exit Sub
                End If
                ' On-screen path: the filled template is shown in the page's print area.
                sInnerHtml = sInnerHtml.Replace("[PoweredBy]", "")
                PrintAreaDiv.InnerHtml = sInnerHtml.ToString().Trim()

                ' The PDF download starts only after PrintAreaDiv has been set. Generation errors
                ' are logged but not reported to the caller.
                If bPdfGeneratePDF = "Y" Then
                    Dim objGenPdf As New PDFGenerator
                    Dim sFileName As String
                    Dim strError As String
                    objGenPdf.SourceHtmlString = sInnerHtml
                    sFileName = "Certificate_" & Request("pt_no") & ".pdf"
                    objGenPdf.GenerateAndDownloadPdf(sFileName, False, False)
                    strError = objGenPdf.ErrorString
                    If Trim(strError).Length > 0 Then
                        ClsGenFun.AddToLogFile("Certificate PDF : " & strError)
                    End If
                End If


                ' The page title becomes the certificate's template name, replacing the initial
                ' "Certificate".
                spTitle.InnerText = CertificateSettings.Rows(0)("TemplateName").ToString.Trim
            End If

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL. The exception is then swallowed.
            ClsGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Maps a period type to its English label. Any value not listed gives an empty string, so
    ''' callers print only the number.
    ''' </summary>
    Private Function GetPeriodType(ByVal nCode As EMRItemDto.PeriodTypes) As String
        Select Case nCode
            Case EMRItemDto.PeriodTypes.Days
                GetPeriodType = "Days"
            Case EMRItemDto.PeriodTypes.Weeks
                GetPeriodType = "Weeks"
            Case EMRItemDto.PeriodTypes.Hours
                GetPeriodType = "Hours"
            Case EMRItemDto.PeriodTypes.Months
                GetPeriodType = "Months"
            Case EMRItemDto.PeriodTypes.Years
                GetPeriodType = "Years"
            Case Else
                GetPeriodType = ""

        End Select
    End Function


    ''' <summary>
    ''' Fills the treatment slip template with patient, doctor, visit and insurance details, then
    ''' inserts either lab or radiology results depending on Request("Page"). It shows the result in
    ''' PrintAreaDiv and, when Pdfprint=Y, streams it as an inline PDF instead. Exceptions are
    ''' logged and swallowed.
    ''' </summary>
    Private Sub LoadLabResultPrint()

        Dim sInnerHtml As String
        Dim ClsPatient As New PatientBLL
        Dim ClsHospital As New HospitalBLL
        Dim dtPatient As New DataTable
        Dim sImageName As String = ""
        Dim dtDoctorItemDetails As New DataTable
        Dim sGender As String
        Dim sAge As String = ""
        Dim sLabRe As String = ""
        Dim ClsOpConsultBLL As New OpConsultBLL
        Dim dtOpConsult As New DataTable
        Dim ClsDoc As New DoctorBLL
        Dim sInformationSource As String = ""
        Dim sNextKinContact As String = ""
        Dim sPolicy As String = ""
        Dim sCardNum As String = ""

        Dim dtLabResult As New DataTable
        Dim ClsLabResultBLL As New LabResultBLL
        Dim ClsGenFun As New GenFunction

        Dim pdfsrc As StringWriter
        Dim pdfhtml As HtmlTextWriter

        Dim ilh As FileInfo
        Dim vo As String
        Dim strHTML As String
        Dim sInfo As StreamReader
        Dim sServerPath As String
        Try

            Dim sRequestType As String = Request("RepType")
            ' The script passed here hides the element with id DocSign on the client.
            RunScript("$('#DocSign').css('display','none');", True)


            spTitle.InnerText = ""


            sServerPath = Server.MapPath("~") & "\html\"
            ilh = New FileInfo(sServerPath & "TreatmentSlip.html")
            sInfo = ilh.OpenText
            sInnerHtml = Server.HtmlDecode(sInfo.ReadToEnd)
            sInfo.Close()

            dtPatient = ClsPatient.GetPatientById(Request("PT_NO"))
            ' The doctor filter is built as a text expression. Single quotes in DoCode are
            ' doubled, so the value stays inside its quoted literal.
            dtDoctorItemDetails = ClsDoc.GetDatatable("A.DO_CODE = '" & Replace(Request("DoCode"), "'", "''") & "'")
            ' Patient, doctor and hospital tokens are replaced only when the patient is found.
            ' Otherwise they remain in the output as written in the template.
            If dtPatient.Rows.Count > 0 Then
                ClsGenFun.HospitalInformation(sInnerHtml)

                sInnerHtml = sInnerHtml.Replace("[PatientID]", dtPatient.Rows(0)("PT_NO"))

                sInnerHtml = sInnerHtml.Replace("[PatientName]", StrConv(dtPatient.Rows(0)("PTC_PTNAME"), VbStrConv.ProperCase))

                ' The two address lines are joined with a comma only when both are non-null. For
                ' example, "12 Main St" and DBNull give "12 Main St" with no comma, while two
                ' empty strings still give ",".
                If Not IsDBNull(dtPatient.Rows(0)("PTC_LOADD1")) And Not IsDBNull(dtPatient.Rows(0)("PTC_LOADD2")) Then
                    sInnerHtml = sInnerHtml.Replace("[Address1]", dtPatient.Rows(0)("PTC_LOADD1").ToString() & "," & dtPatient.Rows(0)("PTC_LOADD2").ToString())
                Else
                    sInnerHtml = sInnerHtml.Replace("[Address1]", dtPatient.Rows(0)("PTC_LOADD1").ToString() & dtPatient.Rows(0)("PTC_LOADD2").ToString())
                End If

                If Not IsDBNull(dtPatient.Rows(0)("PTC_LOADD3")) And Not IsDBNull(dtPatient.Rows(0)("PTC_LOADD4")) Then
                    sInnerHtml = sInnerHtml.Replace("[Address2]", dtPatient.Rows(0)("PTC_LOADD3").ToString() & "," & dtPatient.Rows(0)("PTC_LOADD4").ToString())
                Else
                    sInnerHtml = sInnerHtml.Replace("[Address2]", dtPatient.Rows(0)("PTC_LOADD3").ToString() & dtPatient.Rows(0)("PTC_LOADD4").ToString())
                End If

                sInnerHtml = sInnerHtml.Replace("[Sex]", GetGender(dtPatient.Rows(0)("PTC_SEX")))
                sInnerHtml = sInnerHtml.Replace("[Age]", dtPatient.Rows(0)("PtAge").ToString())

                If IsDBNull(dtPatient.Rows(0)("PTD_DOB")) Then
                    sInnerHtml = sInnerHtml.Replace("[DOB]", "")
                Else
                    ' Dates are formatted dd/MM/yyyy with the invariant culture, so the output
                    ' does not depend on server locale.
                    sInnerHtml = sInnerHtml.Replace("[DOB]", CDate(dtPatient.Rows(0)("PTD_DOB")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))

                End If

                If Request("VisitDate").Trim.Length > 0 Then
                    ' The visit date comes straight from the request, so it is HTML-encoded before
                    ' insertion.
                    sInnerHtml = sInnerHtml.Replace("[DoVisit]", Server.HtmlEncode(Request("VisitDate")))

                Else
                    sInnerHtml = sInnerHtml.Replace("[DoVisit]", "")
                End If

                sInnerHtml = sInnerHtml.Replace("[Home]", dtPatient.Rows(0)("PTC_LOPHONE").ToString())
                sInnerHtml = sInnerHtml.Replace("[Work]", dtPatient.Rows(0)("PT_NO"))

                sInnerHtml = sInnerHtml.Replace("[Email]", dtPatient.Rows(0)("PTC_EMAIL").ToString())
                sInnerHtml = sInnerHtml.Replace("[Mobile]", dtPatient.Rows(0)("PTC_MOBILE").ToString())
                ' Doctor tokens are filled only when the filter returned a row. Otherwise they
                ' stay in the template.
                If Not dtDoctorItemDetails Is Nothing Then
                    If dtDoctorItemDetails.Rows.Count > 0 Then
                        sInnerHtml = sInnerHtml.Replace("[DoctorName]", dtDoctorItemDetails.Rows(0)("DocName").ToString())
                        sInnerHtml = sInnerHtml.Replace("[DocQualification]", dtDoctorItemDetails.Rows(0)("DocQualification").ToString())
                        sInnerHtml = sInnerHtml.Replace("[Speciality]", dtDoctorItemDetails.Rows(0)("DocSpeciality").ToString())
                        sInnerHtml = sInnerHtml.Replace("[RegNo]", dtDoctorItemDetails(0)("DocRegNo").ToString())

                    End If
                End If
                sInnerHtml = sInnerHtml.Replace("[SourceOfInromation]", dtPatient.Rows(0)("SOURCEOFINFORMATION").ToString())
                sInnerHtml = sInnerHtml.Replace("[Nationality]", dtPatient.Rows(0)("PTC_NATIONALITY").ToString())
                sInnerHtml = sInnerHtml.Replace("[Religion]", dtPatient.Rows(0)("RELIGION").ToString())
                sInnerHtml = sInnerHtml.Replace("[Occupation]", dtPatient.Rows(0)("OCCUPATION").ToString())
                sInnerHtml = sInnerHtml.Replace("[MStatus]", dtPatient.Rows(0)("MARRITALSTATUS").ToString())
                sInnerHtml = sInnerHtml.Replace("[NextKin]", dtPatient.Rows(0)("NEXTOFKIN").ToString())
                sInnerHtml = sInnerHtml.Replace("[Relation]", dtPatient.Rows(0)("KINRELATION").ToString())
                sInnerHtml = sInnerHtml.Replace("[Region]", dtPatient.Rows(0)("REGION").ToString())

                ' The MLC and Dynamic tokens have no source in this print and are removed.
                sInnerHtml = sInnerHtml.Replace("[MLC]", "")

                sInnerHtml = sInnerHtml.Replace("[Dynamic]", "")

                ' The print timestamp uses a 12-hour clock with an AM/PM marker.
                sInnerHtml = sInnerHtml.Replace("[PrintDate]", System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                ' A missing registration date leaves [RegDate] empty.
                If IsDBNull(dtPatient.Rows(0)("PTD_DATE")) Then
                    vo = ""
                Else
                    vo = CDate(dtPatient.Rows(0)("PTD_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                End If
                sInnerHtml = sInnerHtml.Replace("[RegDate]", vo)
                sInnerHtml = sInnerHtml.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))
                Dim ClsHos As New HospitalSettingsDto
                Dim ClsSettingsBLL As New SettingsBLL
                ClsHos = ClsSettingsBLL.GetHospitalSettings
                ' The emergency number comes from hospital-wide settings. When it is empty, the
                ' token is removed.
                If ClsHos.EmergencyPhoneNumber <> "" Then
                    sInnerHtml = sInnerHtml.Replace("[EmergencyNo]", ClsHos.EmergencyPhoneNumber)
                Else
                    sInnerHtml = sInnerHtml.Replace("[EmergencyNo]", "")
                End If

            End If

            pdfsrc = New StringWriter()
            pdfhtml = New HtmlTextWriter(pdfsrc)

            Dim objOpConsultBLL As New OpConsultBLL
            Dim rodcOp As New OpConsultDto
            Dim sEmail As String = ""
            Dim sLab As String = ""

            ' Treatment details are not part of this print, so their tokens are removed.
            sInnerHtml = sInnerHtml.Replace("[Details]", "")
            sInnerHtml = sInnerHtml.Replace("[Treatment]", "")


            ' The consultation is found by visit number, patient and doctor. Only its insurance
            ' serial number is used here.
            rodcOp = objOpConsultBLL.GetOpConsultation(Request("VisitNo"), Request("pt_no"), Request("DoCode"), "N")
            If rodcOp.InsuranceSlNo.Length > 0 Then
                Dim ClsIns As New InsuranceBLL
                Dim roIns As New InsuranceDto
                roIns = ClsIns.GetInsurancesByInsSlNo(rodcOp.InsuranceSlNo)
                ' When the insurance member ID is blank, the policy number is shown in its place.
                If roIns.InsuranceMemberID.Trim().Length = 0 Then
                    roIns.InsuranceMemberID = roIns.PolicyNumber
                End If

                If roIns.InsuranceMemberID.Length > 0 Then
                    sInnerHtml = sInnerHtml.Replace("[MemberId]", roIns.InsuranceMemberID.Trim())
                Else
                    sInnerHtml = sInnerHtml.Replace("[MemberId]", "")
                End If
            Else
                sInnerHtml = sInnerHtml.Replace("[MemberId]", "")
            End If


            ' Page=RADIOLOGY selects radiology results and titles; any other value selects lab
            ' results.
            If Request("Page") = "RADIOLOGY" Then
                sLab = LoadRadiology()
                sInnerHtml = sInnerHtml.Replace("[Patient Treatment Summary]", "Radiology Results")
            Else
                sLab = LoadLabResultNew()
                sInnerHtml = sInnerHtml.Replace("[Patient Treatment Summary]", "Lab Results")

            End If

            ' A subtitle heading is added only when result content exists, so an empty result
            ' leaves no stray heading.
            If sLab <> "" Then
                If Request("Page") = "RADIOLOGY" Then
                    sLab = "<h3 class='PrintSubTitle' >Radiology Results</h3> <br/>" & sLab
                Else
                    sLab = "<h3 class='PrintSubTitle' >Lab Result</h3> <br/>" & sLab
                End If

            End If

            sInnerHtml = sInnerHtml.Replace("[Lab]", sLab)
            ' The page's print area is filled even when a PDF follows.
            PrintAreaDiv.InnerHtml = sInnerHtml

            If Request("Pdfprint") = "Y" Then
                ' Self-closed row tags are rewritten as closing tags only in the HTML handed to
                ' the PDF generator.
                sInnerHtml = sInnerHtml.Replace("<tr />", "</tr>")
                Dim ClsGen As New GenFunction
                Dim bPDFGen() As Byte
                Dim sFileName As String
                Dim strError As String


                Dim objGenPdf As New PDFGenerator
                objGenPdf.SourceHtmlString = sInnerHtml
                sFileName = "LabResult" & Request("pt_no") & ".pdf"
                ' The PDF is generated into a byte array. Success is judged by an empty
                ' ErrorString.
                bPDFGen = objGenPdf.GeneratePdfDocument(True, True)
                strError = objGenPdf.ErrorString
                If Trim(strError).Length > 0 Then
                    ' On a generation error, buffered output is cleared and the error is logged.
                    ' No PDF is sent.
                    Response.Clear()
                    ClsGen.AddToLogFile("LoadLabResult:" & strError)

                Else
                    ' The PDF is sent inline with a file name and no caching. SuppressContent and
                    ' CompleteRequest stop the page's own markup from being appended after the PDF
                    ' bytes.
                    Response.ContentType = ("application/pdf")
                    Response.AddHeader("content-disposition", "inline;filename=" & sFileName)
                    Response.Cache.SetCacheability(System.Web.HttpCacheability.NoCache)
                    Response.ContentEncoding = System.Text.Encoding.UTF8
                    Response.BinaryWrite(bPDFGen)
                    Response.HeaderEncoding = System.Text.Encoding.UTF8
                    Response.Flush()
                    Response.SuppressContent = True
                    Me.ApplicationInstance.CompleteRequest()
                End If
            End If


            Exit Sub

        Catch ex As Exception

            ' The log entry records the method name, the exception message and the raw request
            ' URL. The exception is then swallowed.
            ClsGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex)
            Exit Sub
        End Try
    End Sub

End Class
