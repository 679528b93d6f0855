Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.IO
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Text
Imports Cylaza.Mediware.PdfGenerator
Imports System.Web.Configuration
Imports System.Web.UI

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "DischargeSummary"
    ''' <summary>
    ''' Fills the pre-discharge HTML template in a fixed order: hospital and patient details,
    ''' doctor, clinical summary, surgery details, prescription advice, then other advice. Each
    ''' section swaps its own bracketed placeholders, and the result is written to PrintAreaDiv.
    ''' Exceptions are logged here and not rethrown.
    ''' </summary>
    Public Function LoadPreDischargeSummary() As Object
        Dim objSummaryBLL As New Cylaza.Sysatro.CAS.Domain.ClinicalSummaryBLL
        Dim dtTemplate As DataTable
        Dim htmlText As String
        Dim fnEmr As New GenFunction
        dtTemplate = New DataTable
        Dim objConsultBLL As IPConsultBLL
        Dim consultDto As IPConsultDto
        Dim objInvestBLL As IPInvestigationBLL
        Dim objPrescBLL As IPPrescriptionBLL
        Dim dtSummary As New DataTable
        htmlText = ""
        Dim sbBuff As StringBuilder
        Dim genFn As GenFunction
        Dim reader As StreamReader
        Dim strTemp1, strTemp2 As String
        Dim strTemp3 As String = ""
        strTemp1 = ""
        strTemp2 = ""
        sbBuff = New StringBuilder
        ' sbBuff is shared by the clinical summary, surgery and advice sections. Each section
        ' calls Clear after its Replace, so none of them picks up text from the section before it.
        sbBuff.Append("")
        Dim slNo As String = ""
        objPrescBLL = New IPPrescriptionBLL
        consultDto = New IPConsultDto
        objConsultBLL = New IPConsultBLL
        objInvestBLL = New IPInvestigationBLL
        Dim templateCount As Integer = 0
        genFn = New GenFunction
        Dim crDoctor As Criteria
        Dim objDoctorBLL As DoctorBLL
        Dim doctor As DoctorDto
        Dim dtPrescription, dtSurgery As DataTable
        Dim htmlWriter As HtmlTextWriter
        Dim strWriter As StringWriter
        Dim dtAdmission As DataTable
        Dim templateFile As FileInfo
        Dim htmlPath As String
        Dim rowIdx As Integer
        Dim drSurgery As DataRow
        Dim surgeryDate As String
        Dim rowNum As Integer
        Dim drPresc As DataRow
        Dim statusText As String

        Try
            spTitle.InnerText = "Pre-Discharge Summary"
            htmlPath = Server.MapPath("~") & "\html\"
            templateFile = New FileInfo(htmlPath & "PreDischargeSummaryPreview.html")
            reader = templateFile.OpenText()
            ' Decoding happens once, before any placeholder is replaced. Values inserted later
            ' with Server.HtmlEncode therefore stay encoded in the output.
            htmlText = Server.HtmlDecode(reader.ReadToEnd())
            reader.Close()

            genFn.HospitalInformation(htmlText, "")
            PatientDetails(htmlText)

            doctor = New DoctorDto
            objDoctorBLL = New DoctorBLL
            crDoctor = New Criteria

            ' The consultation is looked up with the current time, and its OpnKey later decides
            ' where the advice rows come from.
            consultDto = objConsultBLL.GetIPConsultation(Request("IPNo"), Request("pt_no"), Request("DoCode"), DateTime.Now, "", "", Date.MinValue)
            dtAdmission = objConsultBLL.Get_IPAdmissDetails(Request("IPNo"))

            crDoctor.Add("DoCode", "=", Request("DoCode"), "")
            ' The consultation key is stored in the hidden field before the doctor lookup, so it
            ' is set even when no doctor matches.
            hidOpnKey.Value = CStr(consultDto.OpnKey)
            ' ElementAtOrDefault(0) yields Nothing when no doctor has this code. The next line
            ' then substitutes an empty DoctorDto so the three Replace calls below still have an
            ' object to read.
            doctor = objDoctorBLL.Retrieve(crDoctor).ElementAtOrDefault(0)
            If doctor Is Nothing Then doctor = New DoctorDto

            htmlText = htmlText.Replace("[DoctorName]", Server.HtmlEncode(doctor.DocName.ToString()))
            htmlText = htmlText.Replace("[DocQualification]", Server.HtmlEncode(doctor.DocQualification.ToString()))
            htmlText = htmlText.Replace("[Speciality]", Server.HtmlEncode(doctor.Speciality.ToString()))

            strWriter = New StringWriter()
            htmlWriter = New HtmlTextWriter(strWriter)

            '..Clinical summary
            dtTemplate.Clear()
            ' An absent query value comes back as Nothing, and in Visual Basic Nothing <> "" is
            ' False. So TrSlno is used both when CvSlno is missing and when it is empty.
            If Request("CvSlno") <> "" Then
                slNo = Request("CvSlno")
            Else
                slNo = Request("TrSlno")
            End If

            dtTemplate = objSummaryBLL.ClinicalSummaryTemplate()
            ' The OpnKey here comes from the query string, not from consultDto. CLng of Nothing
            ' gives 0, but a non-numeric value such as "abc" throws, and the Catch below then
            ' leaves the print area unfilled.
            dtSummary = objSummaryBLL.GetClinicalSummary(Request("IPNo"), Request("DoCode"), Request("pt_no"), slNo, CLng(Request("OpnKey")))
            templateCount = dtTemplate.Rows.Count

            If dtTemplate IsNot Nothing AndAlso dtTemplate.Rows.Count > 0 Then
                sbBuff.AppendLine("<table class='TableData' style='width:100%;'>")
                ' Each template row names a column of the summary result in DTC_PREDISDBCOULMNNAME
                ' and its label in DTC_DISPLAYDESC. Only the first summary row is read, and a null
                ' value drops that line from the table. A column name that does not exist in
                ' dtSummary makes Item throw into the Catch.
                For rowIdx = 0 To dtTemplate.Rows.Count - 1
                    If dtSummary.Rows.Count > 0 Then
                        If Not IsDBNull(dtSummary.Rows(0).Item(dtTemplate.Rows(rowIdx)("DTC_PREDISDBCOULMNNAME"))) Then
                            sbBuff.AppendLine("<tr>")
                            sbBuff.AppendLine("<td style='font-weight: bold;width: 36%;'>" & Server.HtmlEncode(Convert.ToString(dtTemplate.Rows(rowIdx)("DTC_DISPLAYDESC"))) & "</td>")
                            sbBuff.AppendLine("<td>: " & Server.HtmlEncode(dtSummary.Rows(0).Item(dtTemplate.Rows(rowIdx)("DTC_PREDISDBCOULMNNAME")).ToString().Trim()) & "</td>")
                            sbBuff.AppendLine("</tr>")
                        End If
                    End If
                Next
                sbBuff.AppendLine("</table>")
            End If
            ' When the template table has no rows, sbBuff holds only the empty string appended at
            ' the start, so the placeholder is removed rather than left visible.
            htmlText = htmlText.Replace("[ClinicalSummary]", sbBuff.ToString())
            sbBuff.Clear()

            '..Surgery details
            dtSurgery = New DataTable
            dtSurgery = objSummaryBLL.GetSurgeryDetails(Request("IPNo"), Request("pt_no"), Request("DoCode"), "", Date.MinValue)
            If dtSurgery.Rows.Count > 0 Then
                sbBuff.AppendLine("<table class='TableData' style='width:100%;'>")
                ' Every surgery row prints Surgery Name, Operative Findings, Description and Post
                ' Operative Diagnosis lines, with null fields shown as ": ". The Surgery Date line
                ' appears only when OT_DATE is not null.
                For Each drSurgery In dtSurgery.Rows
                    If Not IsDBNull(drSurgery("OT_DATE")) Then
                        ' Unlike the post-op order times, this date is formatted without an
                        ' explicit culture, so its text follows the server's culture settings.
                        surgeryDate = CDate(drSurgery("OT_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt")
                        sbBuff.AppendLine("<tr>")
                        sbBuff.AppendLine("<td style='font-weight: bold;width: 36%;'>Surgery Date</td>")
                        sbBuff.AppendLine("<td>: " & surgeryDate & "</td>")
                        sbBuff.AppendLine("</tr>")
                    End If

                    sbBuff.AppendLine("<tr>")
                    sbBuff.AppendLine("<td style='font-weight: bold;width: 36%;'>Surgery Name</td>")
                    If Not IsDBNull(drSurgery("SP_NAME")) Then
                        sbBuff.AppendLine("<td>: " & Server.HtmlEncode(Convert.ToString(drSurgery("SP_NAME"))) & "</td>")
                    Else
                        sbBuff.AppendLine("<td>: </td>")
                    End If
                    sbBuff.AppendLine("</tr>")

                    sbBuff.AppendLine("<tr>")
                    sbBuff.AppendLine("<td style='font-weight: bold;width: 36%;'>Operative Findings</td>")
                    If Not IsDBNull(drSurgery("OPER_FINDINGS")) Then
                        sbBuff.AppendLine("<td>: " & Server.HtmlEncode(Convert.ToString(drSurgery("OPER_FINDINGS"))) & "</td>")
                    Else
                        sbBuff.AppendLine("<td>: </td>")
                    End If
                    sbBuff.AppendLine("</tr>")

                    sbBuff.AppendLine("<tr>")
                    sbBuff.AppendLine("<td style='font-weight: bold;width: 36%;'>Description</td>")
                    If Not IsDBNull(drSurgery("DESC_PROC")) Then
                        sbBuff.AppendLine("<td>: " & Server.HtmlEncode(Convert.ToString(drSurgery("DESC_PROC"))) & "</td>")
                    Else
                        sbBuff.AppendLine("<td>: </td>")
                    End If
                    sbBuff.AppendLine("</tr>")

                    sbBuff.AppendLine("<tr>")
                    sbBuff.AppendLine("<td style='font-weight: bold;width: 36%;'>Post Operative Diagnosis</td>")
                    If Not IsDBNull(drSurgery("POSTOPER")) Then
                        sbBuff.AppendLine("<td>: " & Server.HtmlEncode(Convert.ToString(drSurgery("POSTOPER"))) & "</td>")
                    Else
                        sbBuff.AppendLine("<td>: </td>")
                    End If
                    sbBuff.AppendLine("</tr>")
                Next
                sbBuff.AppendLine("</table>")
                ' The caption and the body are replaced as a pair. With no surgery rows, both are
                ' blanked so no empty heading is left in the printout.
                htmlText = htmlText.Replace("[SurgeryDetailsCaption]", "Surgery Details")
                htmlText = htmlText.Replace("[SurgeryDetails]", sbBuff.ToString())
            Else
                htmlText = htmlText.Replace("[SurgeryDetailsCaption]", String.Empty)
                htmlText = htmlText.Replace("[SurgeryDetails]", String.Empty)
            End If
            sbBuff.Clear()

            '..Advice (prescription)
            dtPrescription = New DataTable
            ' A positive OpnKey loads that consultation's prescription, and an empty result falls
            ' back to the previous prescription. With OpnKey 0 the code goes straight to
            ' LoadPreviousPrescription.
            If consultDto.OpnKey > 0 Then
                dtPrescription = objPrescBLL.LoadPrescription(consultDto.OpnKey, "", Request("CvSlno"), Request("TrSlno"), "", "N", "N", "N", "", "", "N")
                If dtPrescription IsNot Nothing AndAlso dtPrescription.Rows.Count = 0 Then
                    dtPrescription = objPrescBLL.LoadPreviousPrescription(Request("pt_no"), Request("Docode"), 0, Request("IpNo"), False)
                End If
            Else
                dtPrescription = objPrescBLL.LoadPreviousPrescription(Request("pt_no"), Request("Docode"), 0, Request("IpNo"), False)
            End If

            If dtPrescription.Rows.Count > 0 Then
                htmlText = htmlText.Replace("[AdviceCaption]", "Advice")
                sbBuff.AppendLine("<table class='TableData' style='width:100%;'>")
                sbBuff.AppendLine("<tr>")
                ' The headers do not match the field names below: the Dosage column shows
                ' Frequency and the Days column shows Period.
                sbBuff.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Sl.No</td>")
                sbBuff.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Medicine Name</td>")
                sbBuff.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Dosage</td>")
                sbBuff.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Days</td>")
                sbBuff.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Qty</td>")
                sbBuff.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Status</td>")
                sbBuff.AppendLine("</tr>")
                ' Serial numbers start at 1 and count every prescription row in the order the
                ' query returns them.
                rowNum = 1
                For Each drPresc In dtPrescription.Rows
                    sbBuff.AppendLine("<tr>")
                    sbBuff.AppendLine("<td>" & rowNum & "</td>")
                    sbBuff.AppendLine("<td> " & Server.HtmlEncode(Convert.ToString(drPresc("MedicineName"))) & "</td>")
                    sbBuff.AppendLine("<td> " & Server.HtmlEncode(Convert.ToString(drPresc("Frequency"))) & "</td>")
                    sbBuff.AppendLine("<td> " & Server.HtmlEncode(Convert.ToString(drPresc("Period"))) & "</td>")
                    sbBuff.AppendLine("<td> " & Server.HtmlEncode(Convert.ToString(drPresc("Total_Qty"))) & "</td>")
                    statusText = ""
                    ' Codes 1 to 5 map to fixed labels. Any other code, or a null status, prints
                    ' an empty Status cell.
                    If Not IsDBNull(drPresc("Status")) Then
                        If drPresc("Status") = 2 Then
                            statusText = "Continue"
                        ElseIf drPresc("Status") = 1 Then
                            statusText = "Stop"
                        ElseIf drPresc("Status") = 3 Then
                            statusText = "Stop After Course"
                        ElseIf drPresc("Status") = 4 Then
                            statusText = "Stat & Continue"
                        ElseIf drPresc("Status") = 5 Then
                            statusText = "Stat"
                        Else
                            statusText = ""
                        End If
                    End If
                    sbBuff.AppendLine("<td> " & statusText & "</td>")
                    sbBuff.AppendLine("</tr>")
                    rowNum += 1
                Next
                sbBuff.AppendLine("</table>")
                htmlText = htmlText.Replace("[Advice]", sbBuff.ToString())
            Else
                htmlText = htmlText.Replace("[AdviceCaption]", String.Empty)
                htmlText = htmlText.Replace("[Advice]", String.Empty)
            End If

            '..Other advice
            If Not IsDBNull(consultDto.IPOthrAdvice) AndAlso consultDto.IPOthrAdvice <> "" Then
                ' String.Replace is case-sensitive, so the template must spell these placeholders
                ' exactly as written here, including the lowercase "caption".
                htmlText = htmlText.Replace("[OtherAdvicecaption]", "Other Advices")
                htmlText = htmlText.Replace("[OtherAdvice]", Server.HtmlEncode(consultDto.IPOthrAdvice))
            Else
                htmlText = htmlText.Replace("[OtherAdvicecaption]", String.Empty)
                htmlText = htmlText.Replace("[OtherAdvice]", String.Empty)
            End If

            ' This assignment is the last step in the Try block. If any earlier step throws, the
            ' div keeps its previous content.
            PrintAreaDiv.InnerHtml = htmlText

        Catch ex As Exception
            ' The log entry records the method name, the message and the raw request URL, and the
            ' method then returns normally to its caller.
            genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Function
#End Region

#Region "DiseaseStatus"
    ''' <summary>
    ''' Each click of the sort button simply re-runs LoadIPInvestigations, so the sort is applied
    ''' when the investigations are rebuilt.
    ''' </summary>
    Protected Sub btSort_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btSort.ServerClick

        LoadIPInvestigations()

    End Sub
#End Region

#Region "Radiology"
    ''' <summary>
    ''' Returns an HTML fragment for the first scan result matching the query string. The fragment
    ''' holds an optional remarks box, the group and test titles, the scan date, the result body and
    ''' an optional impression. An empty string means nothing matched or no search was asked for.
    ''' </summary>
    Private Function LoadRadiology() As String

        Dim dtrad As New LabResultBLL()
        Dim genfunctn As New GenFunction
        Dim dt As New DataTable
        Dim sb As New StringBuilder
        Dim frmDte, toDte As Date
        Dim resDiv As String
        Dim HospInfo As String = ""
        Dim cols As String = ""
        Dim dtTemp As New DataTable
        Dim objhospBLL As New HospitalBLL
        resDiv = ""

        Try
            Dim Pdcode As String = ""
            ' PdCode is optional and narrows only the date-range search, where an absent value is
            ' passed as an empty string.
            If Not IsNothing(Request("PdCode")) Then
                Pdcode = Request("PdCode")
            End If
            ' A search runs only when both dates are given or BillNo is non-empty. For example,
            ' Fdate set but Tdate empty and no BillNo leaves dt as an empty table, and the method
            ' returns "".
            If (Request("Fdate") <> "" And Request("Tdate") <> "") Or Len(Request("BillNo")) > 0 Then
                ' Both dates are parsed even on the bill-number path, which passes Date.MinValue
                ' instead. The parse results do not decide whether the search runs.
                If genfunctn.ConvertToDate(Request("Fdate"), frmDte, "dd/MM/yyyy") Then
                End If
                If genfunctn.ConvertToDate(Request("Tdate"), toDte, "dd/MM/yyyy") Then
                End If
                ' A bill number takes precedence over the date range. That path passes BillNo and
                ' Serial and leaves PdCode out.
                If Len(Request("BillNo")) > 0 Then
                    dt = dtrad.GetScanResult(Request("PT_NO"), Date.MinValue, Date.MinValue, Request("BillNo").Trim(), Request("Serial"), "", Request("DoCode"), "", 0, "", 0)
                Else
                    dt = dtrad.GetScanResult(Request("PT_NO"), frmDte, toDte, "", "", Pdcode, Request("DoCode"), "", 0, "", 0)
                End If
            End If

            ' Only the first returned row is rendered, even when the search matches several scans.
            If dt.Rows.Count > 0 Then
                'if the patient is not viewed and informed by doctor and patient updated
                If Not (IsDBNull(dt.Rows(0)("DoctorViewRemarks"))) Or Not (IsDBNull(dt.Rows(0)("PatientInformRemarks"))) Then

                    ' The remarks box is positioned absolutely at the right edge, so it overlays
                    ' the titles that follow instead of pushing them down.
                    resDiv = resDiv & "<div style='position:absolute;right:10px; width:50%; float:right;margin-top:-10px'>"
                    '..Check Doctor Remarks
                    If Not (IsDBNull(dt.Rows(0)("DoctorViewRemarks"))) Then
                        resDiv = resDiv & "    <span class='TLabel'>Doctor Viewed Remarks</span> "
                        resDiv = resDiv & "    <span class='TValue'>" & Server.HtmlEncode(Trim(dt.Rows(0)("DoctorViewRemarks"))) & "</span> "
                    End If
                    '..Check Patient Remarks
                    If Not (IsDBNull(dt.Rows(0)("PatientInformRemarks"))) Then
                        ' resDiv already holds the opening div at this point, so the line break is
                        ' added before the patient remarks whether or not doctor remarks were
                        ' written.
                        If resDiv.ToString().Length > 0 Then
                            resDiv = resDiv & "<br/>"
                        End If
                        resDiv = resDiv & "    <span class='TLabel'>Patient Informed Remarks</span> "
                        resDiv = resDiv & "   <span class='TValue'>" & Server.HtmlEncode(Trim(dt.Rows(0)("PatientInformRemarks"))) & "</span> "
                    End If
                    resDiv = resDiv & "</div>"
                End If

                If dt.Rows.Count > 0 Then
                    resDiv = resDiv & "<div class='ProcTitle'><u>" & Server.HtmlEncode(Convert.ToString(dt.Rows(0)("PGC_DESC"))) & "</u></div><br/>"
                    resDiv = resDiv & "<div class='ProcTitle'>Test : " & Server.HtmlEncode(Convert.ToString(dt.Rows(0)("PDC_DESC"))) & "</div><br />"
                    resDiv = resDiv & "<div class='Radiology'><div class='DateClass'>Scan Date :" & genfunctn.GetDateString(CDate(dt.Rows(0)("SCAN_DATE")), "dd/MM/yyyy") & "</div></div>"
                    ' The RESULTFORMATINHTML flag "Y" routes the stored text through
                    ' GetRadiologyResultHtml. Any other value treats it as RTF for
                    ' ConvertRtfToText. The same flag also decides how the impression below is
                    ' rendered.
                    If (dt.Rows(0)("RESULTFORMATINHTML") = "Y") Then
                        resDiv = resDiv & GetRadiologyResultHtml(CStr(dt.Rows(0)("SCANDATA")), False)
                    Else
                        resDiv = resDiv & ConvertRtfToText(CStr(dt.Rows(0)("SCANDATA")), True, True)
                    End If

                    'if impression is not null then only add value to the patient history
                    If Not IsDBNull(dt.Rows(0)("impression")) Then
                        resDiv = resDiv & "<div class='ProcTitle'><b>Impression</b> </div>"
                        If (dt.Rows(0)("RESULTFORMATINHTML") = "Y") Then

                            resDiv = resDiv & "<div class='ProcTitle'>" & GetRadiologyResultHtml(CStr(dt.Rows(0)("impression")), False) & "</div><br/>"
                        Else

                            resDiv = resDiv & "<div class='ProcTitle'>" & ConvertRtfToText(CStr(dt.Rows(0)("impression")), True, True) & "</div><br/>"
                        End If
                    End If
                End If

            End If

            Return resDiv

        Catch ex As Exception
            genfunctn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
             ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' On failure the page queues a client error script and returns the string "False".
            ' Callers that insert the result into markup would show that word instead of a
            ' fragment.
            RunScript("ShowError('Error','Failed to Load Previous Visits.');", False)
            Return CStr(False)
        End Try

    End Function
#End Region

End Class
