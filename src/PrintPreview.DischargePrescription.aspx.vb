Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Globalization
Imports System.IO
Imports System.Drawing
Imports System.Linq
Imports System.Web
Imports SautinSoft

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page
#Region "Load Discharge Prescription"
    ''' <summary>
    ''' Builds the discharge prescription print view. It loads the DischargeMedicationSlip.html
    ''' template and fills the hospital, patient, doctor and admission placeholders. It then
    ''' replaces [PrescDetails], [Diagnosis] and [Allergies] with generated HTML tables and writes
    ''' the result into PrintAreaDiv. The rendered page is the real output; the function's return
    ''' value is Nothing on every path. If both hidden range dates are set and the start is after
    ''' the end, it exits before the template is read, so PrintAreaDiv is left as it was.
    ''' </summary>
    Private Function LoadDischargePrescription() As String
        Dim _IPClientComm As New Cylaza.Sysatro.CAS.Domain.IPInvestigationBLL
        Dim fDate, tDate As DateTime
        Dim fromDate As DateTime
        Dim genFun As New GenFunction
        Dim dt As New DataTable
        Dim _Details As String = ""
        Dim _Prescription As String
        Dim s As System.IO.Stream
        Dim fsr As System.IO.StreamReader
        Dim blnComp As Boolean
        Dim filePath As String
        Dim OpnKey As String = ""
        Dim strFdte As String = ""
        Dim strTdte As String = ""
        Dim sb As New System.Text.StringBuilder
        sb.Append("")
        Dim count, srlNo As Integer

        Dim _IPDischargeBLL As New Cylaza.Sysatro.CAS.Domain.IPDischargeBLL
        Dim DischargeDt As New DataTable
        ' The period selector is hidden on the client through RunScript before any other work, so
        ' it stays hidden even when the method leaves early because the range is inverted.
        RunScript("$('#divPeriod').hide();", True)
        ' The range is used only when both hidden fields hold a value; with either one empty,
        ' fDate and tDate keep their default values and the range labels are left untouched.
        If Not (hidFdte.Value = "") AndAlso Not hidTdte.Value = "" Then
            ' Both hidden values are parsed with the day-first dd/MM/yyyy pattern, so a
            ' month-first value would be read with day and month swapped.
            genFun.ConvertToDate(hidFdte.Value, fDate, "dd/MM/yyyy")
            genFun.ConvertToDate(hidTdte.Value, tDate, "dd/MM/yyyy")
            If fDate > tDate Then
                _Details = _Details.Replace("[Details]", "")
                LoadDischargePrescription = Nothing
                Exit Function
            Else
                ' Switches the heading labels into "from ... to ..." form and echoes the raw
                ' hidden-field text rather than a reformatted date.
                lblInvestOn.InnerHtml = "from"
                lblInvgstTo.Visible = True
                lblInvgstTo.InnerHtml = "to"
                lblFrom.InnerText = hidFdte.Value
                lblTo.InnerText = hidTdte.Value
            End If
        End If
        Try
            spTitle.InnerText = "Doctor's Orders"
            ' The template is read from the html folder under the application root; a missing file
            ' throws from OpenText and lands in the Catch, which only logs.
            Dim strLayoutPath As String = Server.MapPath("~") & "\html\"
            Dim oInfo As New System.IO.FileInfo(strLayoutPath + "DischargeMedicationSlip.html")
            Dim oReader As System.IO.StreamReader = oInfo.OpenText()
            ' The template text is HTML-decoded once on load, so entity-encoded markup stored in
            ' the file becomes live markup before any placeholder replacement runs.
            _Details = Server.HtmlDecode(oReader.ReadToEnd())
            oReader.Close()
            ' Hospital and patient placeholders are filled on _Details first, before the doctor
            ' and prescription sections are added.
            genFun.HospitalInformation(_Details, "")
            PatientDetails(_Details)


            Dim ipConsultDtls As New Cylaza.Sysatro.CAS.Core.IPConsultDto
            Dim ipConsultBLL As New Cylaza.Sysatro.CAS.Domain.IPConsultBLL
            Dim objD As New Cylaza.Sysatro.CAS.Core.DoctorDto
            Dim objB As New Cylaza.Sysatro.CAS.Domain.DoctorBLL

            Dim Crt As New Cylaza.Sysatro.CAS.Core.Criteria

            Dim Tdy As DateTime = DateTime.Now()
            ' The consultation is looked up from the query-string identifiers plus the current
            ' time; only its OpnKey is used afterwards, copied into hidOpnKey.
            ipConsultDtls = ipConsultBLL.GetIPConsultation(Request.Item("IPNo"), Request.Item("pt_no"), Request.Item("DoCode"), Tdy, Request.Item("CVSLNO"), Request.Item("TRSLNo"), DateTime.MinValue)

            Dim ipHd As DataTable = ipConsultBLL.Get_IPAdmissDetails(Request.Item("IPNo"))

            Crt.Add("DoCode", "=", Request.Item("DoCode"), "")
            hidOpnKey.Value = ipConsultDtls.OpnKey
            ' Only the first doctor matching DoCode is used; when none matches, an empty DoctorDto
            ' stands in so the three doctor placeholders below are still replaced.
            objD = objB.Retrieve(Crt).ElementAtOrDefault(0)
            If objD Is Nothing Then objD = New DoctorDto
            _Details = _Details.Replace("[DoctorName]", objD.DocName.ToString())
            _Details = _Details.Replace("[DocQualification]", objD.DocQualification.ToString())
            _Details = _Details.Replace("[Speciality]", objD.Speciality.ToString())
            Dim AdmitDate As String
            ' Admission details come from the first row only; with no admission row, [AdmitDate]
            ' stays in the template and txtFrom/txtTo are not set.
            If Not ipHd Is Nothing AndAlso ipHd.Rows.Count > 0 Then
                ' The admission timestamp is shown day-first with a 12-hour clock and an AM/PM
                ' marker.
                AdmitDate = CDate(ipHd.Rows(0)("IPD_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt")
                _Details = _Details.Replace("[AdmitDate]", AdmitDate)
                ' With a user range, the text boxes show the parsed range in invariant culture;
                ' otherwise the To box shows today's date.
                If Not (hidFdte.Value = "") And Not hidTdte.Value = "" Then
                    txtFrom.Value = fDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    txtTo.Value = tDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    txtFrom.Value = fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    txtTo.Value = Tdy.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                End If

            End If
            dt.Clear()
            ' The investigation and generic detail placeholders are blanked because this view
            ' fills only the prescription, diagnosis and allergy sections.
            _Details = _Details.Replace("[InvgstDetails]", "")
            _Details = _Details.Replace("[Details]", "")


            Dim dischargeBLL As New Cylaza.Sysatro.CAS.Domain.DischargeSummaryBLL
            Dim dischargeMedBLL As New Cylaza.Sysatro.CAS.Domain.IPDischargeBLL
            Dim dtMedicines As New DataTable
            Dim dtDisMed As New DataTable
            Dim dtDischargeSummary As New DataTable
            Dim dsSlno As Int64 = 0
            ' dsSlno comes from the first discharge summary row and stays 0 when there is none.
            ' The same value keys the medicine, other-advice and diagnosis lookups below, so all
            ' sections refer to one summary.
            dtDischargeSummary = dischargeBLL.GetDischargeSummary(Request.Item("IPNO"), Request.Item("CVSLNO"), Request.Item("TRSLNo"), "")
            If dtDischargeSummary.Rows.Count > 0 Then
                dsSlno = dtDischargeSummary.Rows(0)("DS_SLNO")
            End If

            ' The table is opened before the row check so the "not found" row and the data rows
            ' share one table, which is closed after the If.
            sb.AppendLine("<table class='TableData' style='width:100%;'>")
            dtMedicines = dischargeMedBLL.GetDischargeMedicines(Request.Item("IPNo"), Request.Item("PT_NO"), dsSlno, "")

            srlNo = 1
            ' Columns are made writable so PrescDate can be overwritten in place in the next loop.
            For Each dc As DataColumn In dtMedicines.Columns
                dc.ReadOnly = False
            Next
            If Not dtMedicines Is Nothing AndAlso dtMedicines.Rows.Count > 0 Then

                ' A row's MedDate, when present, replaces its PrescDate, so all later grouping and
                ' time headings use the medication date in preference to the prescription date.
                For Each dr As DataRow In dtMedicines.Rows
                    If Not IsDBNull(dr("MedDate")) Then
                        dr("PrescDate") = dr("MedDate")
                    Else
                        dr("PrescDate") = dr("PrescDate")
                    End If
                Next

                ' dtDates receives one day-only string per medicine row. Each timestamp is
                ' formatted day-first with its time, parsed back through ConvertToDate and
                ' reformatted as dd/MM/yyyy, so 2:35 PM and 9:10 AM on the same day give the same
                ' string.
                Dim dtDates As New DataTable
                dtDates.Columns.Add("IPDate", Type.GetType("System.String"))
                For count = 0 To dtMedicines.Rows.Count - 1
                    Dim dtNew As DataRow = dtMedicines.NewRow()
                    Dim dtTgt As DataRow = dtDates.NewRow()
                    Dim ipDate, dtIpDate As Date
                    Dim ipDateStr As String
                    ipDate = CDate(dtMedicines.Rows(count)("PrescDate"))
                    ipDateStr = ipDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
                    genFun.ConvertToDate(ipDateStr, dtIpDate, "dd/MM/yyyy hh:mm:ss tt")
                    Dim dtstr As String = dtIpDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                    If dtDates.Columns("IPDate").ToString.Contains(dtstr) Then Continue For
                    dtTgt("IPDate") = dtIpDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                    dtDates.Rows.Add(dtTgt)

                Next

                ' ToTable with distinct set to True keeps a single row per date string, so each
                ' day gets exactly one red header even when several medicines share it.
                Dim dtNewDates As DataTable = dtDates.DefaultView.ToTable(True, "IPDate")
                ' Header row; on medicine rows the first column stays empty, since it holds only
                ' the date and time headings.
                sb.AppendLine("<tr>")
                sb.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'>Date</td>")
                sb.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Sl.No</td>")
                sb.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Medicine Name</td>")
                sb.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Dosage</td>")
                sb.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> UOM</td>")
                sb.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Frequency</td>")
                sb.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Route</td>")
                sb.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Period</td>")
                sb.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Qty</td>")
                sb.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Remarks</td>")
                sb.AppendLine("</tr>")
                ' For every distinct date the whole medicine table is scanned again, so rows print
                ' grouped by day whatever their order in dtMedicines.
                For Each row As DataRow In dtNewDates.Rows
                    Dim ipDate As Date
                    genFun.ConvertToDate(row("IPDate"), ipDate, "dd/MM/yyyy")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td class='TableData' style='font-weight: bold; color :red;'>" + ipDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "</td>")
                    sb.AppendLine("</tr>")
                    ' tmCount counts the medicines already printed under the current date and
                    ' decides whether a time sub-heading is needed.
                    Dim tmCount As Integer = 0
                    For Each rowNew As DataRow In dtMedicines.Rows
                        Dim ipPrTime As Date
                        Dim dtipPrTime As Date
                        ipPrTime = CDate(rowNew("PrescDate"))
                        Dim ipPrTimeStr As String = ipPrTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
                        genFun.ConvertToDate(ipPrTimeStr, dtipPrTime, "dd/MM/yyyy hh:mm:ss tt")
                        If ipDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) = dtipPrTime.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) Then
                            ' The first medicine of a day always gets a time sub-heading showing
                            ' its own time.
                            If tmCount = 0 Then

                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td class='TableData' style='font-weight: bold; color :rgb(196, 192, 101);'>" + dtipPrTime.ToString("hh:mm:ss tt") + "</td>")
                                sb.AppendLine("</tr>")
                            ElseIf tmCount > 0 AndAlso ipDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) = CDate(dtMedicines.Rows(dtMedicines.Rows.IndexOf(rowNew) - 1)("PrescDate")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) AndAlso dtMedicines.Rows(dtMedicines.Rows.IndexOf(rowNew) - 1)("PrescDate") <> rowNew("PrescDate") Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td class='TableData' style='font-weight: bold;color:rgb(196, 192, 101);'>" + dtipPrTime.ToString("hh:mm:ss tt") + " </td>")
                                sb.AppendLine("</tr>")
                            ElseIf Not (tmCount > 0 AndAlso dtMedicines.Rows.Item(dtMedicines.Rows.IndexOf(rowNew))("PrescDate") = rowNew("PrescDate")) Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td class='TableData' style='font-weight: bold;color:rgb(196, 192, 101);'>" + dtipPrTime.ToString("hh:mm:ss tt") + " </td>")
                                sb.AppendLine("</tr>")
                            End If
                            ' srlNo is never reset per date, so numbering runs across the whole
                            ' table: two medicines on one day and one on the next are numbered 1,
                            ' 2 and 3.
                            tmCount = tmCount + 1
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td></td>")
                            sb.AppendLine("<td>" & srlNo & "</td>")
                            sb.AppendLine("<td> " & rowNew("MedicineName") & "</td>")
                            ' Multi-frequency medicines take their dose and frequency lines from a
                            ' separate per-item lookup keyed by IP number, discharge summary
                            ' number and item code.
                            If rowNew("MultiFrequency") = "Y" Then
                                Dim dtMultiFreq As New DataTable
                                dtMultiFreq = _IPDischargeBLL.GetDischargeMedicineMultiDosageDt(rowNew("Ip_No"), rowNew("ds_slno"), rowNew("itemcode"))
                                Dim MultiFreq, MultiDos As String
                                MultiFreq = ""
                                MultiDos = ""
                                Dim flag As Boolean = True
                                ' MultiFreq gathers each dose and MultiDos each frequency with its
                                ' period text, one per line separated by <br />. flag turns False
                                ' as soon as any dose is not a positive number by Val, for example
                                ' an empty or "0" dose.
                                For Each dtRow As DataRow In dtMultiFreq.Rows
                                    If Not (Val(dtRow("ItemMultiDose")) > 0) Then
                                        flag = False
                                    End If
                                    MultiFreq = MultiFreq & dtRow("ItemMultiDose") & "<br />"
                                    MultiDos = MultiDos & dtRow("ItemMultiFreq") & " " & dtRow("ItemMultiPeriod") & dtRow("ItemMultiPeriodDays") & "<br />"
                                Next
                                ' The stacked dose list is shown only when every dose is positive;
                                ' otherwise the row's single Dosage and UOM are used, while the
                                ' Frequency cell still shows the stacked frequency lines.
                                If flag Then
                                    sb.AppendLine("<td class='TableData'>" & MultiFreq & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & rowNew("UOM") & "</td>")
                                Else
                                    sb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(rowNew("Dosage")), "", rowNew("Dosage")) & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(rowNew("UOM")), "", rowNew("UOM")) & "</td>")
                                End If
                                sb.AppendLine("<td class='TableData'>" & MultiDos & "</td>")
                            Else
                                ' Single-frequency rows print Dosage, UOM and Frequency directly,
                                ' with database nulls shown as empty cells.
                                sb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(rowNew("Dosage")), "", rowNew("Dosage")) & "</td>")
                                sb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(rowNew("UOM")), "", rowNew("UOM")) & "</td>")
                                sb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(rowNew("Frequency")), "", rowNew("Frequency")) & "</td>")
                            End If
                            sb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(rowNew("Route")), "", rowNew("Route")) & "</td>")
                            ' The period number and its type description are joined with a space,
                            ' and either part may be empty.
                            sb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(rowNew("Period")), "", rowNew("Period")) & " " & IIf(IsDBNull(rowNew("PeriodTypeDesc")), "", rowNew("PeriodTypeDesc")) & "</td>")
                            sb.AppendLine("<td> " & rowNew("Total_Qty") & "</td>")
                            ' Remarks are HTML-encoded before they are inserted.
                            sb.AppendLine("<td> " & HttpUtility.HtmlEncode(Convert.ToString(rowNew("REMARKS"))) & "</td>")
                            Dim fullPrescribedBy As String = ""
                            sb.AppendLine("</tr>")
                            srlNo = srlNo + 1
                            Continue For
                        End If

                    Next
                Next
            Else
                ' With no medicine rows, the table holds a single "Prescriptions not found" row.
                sb.AppendLine("<tr>")
                sb.AppendLine("<td>Prescriptions not found</td>")
                sb.AppendLine("</tr>")
            End If

            sb.AppendLine("</table>")

            Dim otherAdviceSb As New System.Text.StringBuilder

            ' TabularOtherAdv=Y selects the itemised other-advice table; any other value falls
            ' back to the single free-text OthAdvice field of the discharge summary.
            If Request.Item("TabularOtherAdv") = "Y" Then
                ' dtDischargeSummary is reused here; dsSlno was already read from it, so
                ' overwriting it does not affect the lookups below.
                dtDischargeSummary = _IPDischargeBLL.LoadOtherAdvice(Request.Item("IPNO"), dsSlno)
                If dtDischargeSummary.Rows.Count > 0 Then
                    otherAdviceSb.AppendLine("<table class='TableData FS11 TableDataHover' style='width: 100%; text-align: left;'>")
                    otherAdviceSb.AppendLine("<tr class='TableHead'> <td colspan='7'><strong>Other Advice</strong> </td>")
                    otherAdviceSb.AppendLine("<tr class='TableHead'>")
                    otherAdviceSb.AppendLine("<th width='1%'> Sl#  </th>")
                    otherAdviceSb.AppendLine("<th width='20%'>Medicine </th>")
                    otherAdviceSb.AppendLine("<th width='10%'>Dosage</th>")
                    otherAdviceSb.AppendLine("<th width='10%'>Frequency</th>")
                    otherAdviceSb.AppendLine("<th width='10%'>Route</th>")
                    otherAdviceSb.AppendLine("<th width='10%'>Remarks</th>")
                    otherAdviceSb.AppendLine("<th width='10%'>Period</th>")
                    For Each dataRow As DataRow In dtDischargeSummary.Rows
                        otherAdviceSb.AppendLine("<tr>")
                        otherAdviceSb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(dataRow("OthItemSlno")), "", dataRow("OthItemSlno")) & "</td>")
                        otherAdviceSb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(dataRow("OthMedName")), "", dataRow("OthMedName")) & "</td>")
                        ' A dosage or period of 0 is shown as an empty cell; a non-zero period is
                        ' followed directly by its type description, with no space between them.
                        otherAdviceSb.AppendLine("<td class='TableData'>" & IIf(dataRow("OthDosage") = 0, "", dataRow("OthDosage")) & "</td>")
                        otherAdviceSb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(dataRow("OthFreq")), "", dataRow("OthFreq")) & "</td>")
                        otherAdviceSb.AppendLine("<td class='TableData'>" & IIf(IsDBNull(dataRow("OthRoute")), "", dataRow("OthRoute")) & "</td>")
                        otherAdviceSb.AppendLine("<td class='TableData'>" & HttpUtility.HtmlEncode(Convert.ToString(dataRow("OthRemark"))) & "</td>")
                        otherAdviceSb.AppendLine("<td class='TableData'>" & IIf(dataRow("OthPeriod") = 0, "", dataRow("OthPeriod") & IIf(IsDBNull(dataRow("OthPeriodTypeDesc")), "", dataRow("OthPeriodTypeDesc"))) & "</td>")
                        otherAdviceSb.AppendLine("</tr>")
                    Next
                    otherAdviceSb.AppendLine("</table>")
                End If
            Else
                ' Only the first summary row's OthAdvice is shown, and nothing is emitted when
                ' that value is null or no row is returned.
                dtDischargeSummary = _IPDischargeBLL.GetIpDischargeSummaryDt(Request.Item("IPNo"), Request.Item("PT_NO"), dsSlno, "", "")
                If dtDischargeSummary.Rows.Count > 0 Then
                    If Not IsDBNull(dtDischargeSummary.Rows(0)("OthAdvice")) Then
                        otherAdviceSb.AppendLine("<table class='TableData' style='width:100%;'>")
                        otherAdviceSb.AppendLine("<tbody><tr>")
                        otherAdviceSb.AppendLine("<td colspan='2'><b>Other Advices</b></td>")
                        otherAdviceSb.AppendLine("</tr>")
                        otherAdviceSb.AppendLine("<tr>")
                        ' The advice is HTML-encoded and wrapped in a chain of white-space rules,
                        ' so line breaks typed into the advice survive in the printout across
                        ' browsers.
                        otherAdviceSb.AppendLine("<td colspan='2' style='  white-space: pre;  white-space: pre-wrap;  white-space: pre-line;  white-space: -pre-wrap;  white-space: -o-pre-wrap; white-space: -moz-pre-wrap;  white-space: -hp-pre-wrap;  word-wrap: break-word;'>" & HttpUtility.HtmlEncode(Convert.ToString(dtDischargeSummary.Rows(0)("OthAdvice"))) & "</td>")
                        otherAdviceSb.AppendLine("</tr>")
                        otherAdviceSb.AppendLine("</tbody></table>")
                    End If
                End If
            End If

            ' The prescription section holds the medicine table followed immediately by the
            ' other-advice markup, which may be empty.
            _Details = _Details.Replace("[PrescHeading]", "Prescription Details")
            _Details = _Details.Replace("[PrescDetails]", sb.ToString() + otherAdviceSb.ToString())


            ' The same StringBuilder is emptied and reused for the diagnosis section.
            sb.Clear()
            sb.Append("")


            Dim guideBLL As New Cylaza.Sysatro.CAS.Domain.DiagnosisBLL
            Dim diagnosed As Boolean = False
            Dim secDaig As Boolean = False
            Dim dtDischargeDiagnosis As New DataTable
            Dim dischargeSummaryBLL As New Cylaza.Sysatro.CAS.Domain.IPDischargeBLL
            dtDischargeDiagnosis = dischargeSummaryBLL.LoadDischargeDiagnosis(Request.Item("Pt_No"), dsSlno, "")
            ' The diagnosis table and its title are emitted only when rows exist; with none, the
            ' loop does nothing and [Diagnosis] is replaced with an empty string.
            If dtDischargeDiagnosis.Rows.Count > 0 Then

                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
                sb.AppendLine("<tr ><td  class='PrintSubTitle'>Diagnosis</td><td>&nbsp;</td></tr>")
            End If
            ' Rows are sorted ascending by PRIMARY, so principal diagnoses (1) come before
            ' secondary ones (2).
            For Each Rw As DataRow In dtDischargeDiagnosis.Select("", "PRIMARY")
                sb.AppendLine("    <tr>")
                ' Only the first secondary row carries the "Secondary Diagnosis" label; later
                ' secondary rows, and rows with any other PRIMARY value, get a blank first cell.
                ' Every principal row gets its own label.
                If Rw("PRIMARY") = 2 And secDaig = False Then
                    secDaig = True
                    sb.AppendLine("   <td style='width:15%;' >Secondary Diagnosis </td>")
                ElseIf Rw("PRIMARY") = 1 Then
                    sb.AppendLine("   <td>Principal Diagnosis </td>")
                Else
                    sb.AppendLine("   <td>&nbsp;</td>")
                End If
                ' ODN_REPORT = 1 puts a check mark before the ICD code.
                If Rw("ODN_REPORT") = 1 Then
                    sb.AppendLine("<td>" + "&#x2713; ")
                Else
                    sb.AppendLine("<td>" + " ")
                End If
                sb.AppendLine("<b>" & Rw("ICD_CODE") & "</b>" & " - " & Rw("ICC_DESC") & "</td></tr>")
            Next
            If dtDischargeDiagnosis.Rows.Count > 0 Then
                sb.AppendLine("</table>")
            End If

            _Details = _Details.Replace("[Diagnosis]", sb.ToString())

            Dim allergiesBLL As New Cylaza.Sysatro.CAS.Domain.AllergiesBLL
            Dim dtOAAllergy As New DataTable
            sb.Clear()
            sb.Append("")
            ' Two allergy lists are fetched with the same arguments apart from the final code: "D"
            ' rows feed the "Allergic to" table and "X" rows the "Other Allergies" table.
            dt = allergiesBLL.RetrieveAsDt(Request.Item("PT_NO"), 50, "D")
            dtOAAllergy = allergiesBLL.RetrieveAsDt(Request.Item("PT_NO"), 50, "X")
            If dt.Rows.Count > 0 Then
                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
            End If
            ' count restarts at 1 so each list is numbered from one.
            count = 1
            If dt.Rows.Count > 0 Then
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td  style='color: #000; background-color: #DDDDDD; height: 25px; margin-bottom: 5px;font-weight: bold;'>Allergic to</td>")
                sb.AppendLine("   </tr>")
            End If
            For Each rw As DataRow In dt.Rows
                sb.AppendLine("    <tr>")
                ' The generic name and, when present, the medicine item in parentheses are
                ' proper-cased together, giving lines such as "1. Name (Item)" in title case.
                sb.AppendLine("   <td>" & count & ". " & StrConv(rw("GenericName") & _
                              IIf(IsDBNull(rw("MedicineItem")), "", " (" & rw("MedicineItem") & ") "), VbStrConv.ProperCase) & "</td>")
                sb.AppendLine("   </tr>")
                count = count + 1
            Next
            If dt.Rows.Count > 0 Then
                sb.AppendLine(" </table>")
            End If

            If dtOAAllergy.Rows.Count > 0 Then
                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
            End If
            count = 1
            If dtOAAllergy.Rows.Count > 0 Then
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td  class='PrintSubTitle'>Other Allergies</td>")
                sb.AppendLine("   </tr>")
            End If
            For Each rw As DataRow In dtOAAllergy.Rows
                sb.AppendLine("    <tr>")
                ' Other allergies print as the type followed by the other-allergy text in
                ' parentheses, proper-cased and then HTML-encoded.
                sb.AppendLine("   <td>" & count & ". " & HttpUtility.HtmlEncode(StrConv(rw("ALGYTYPE") & " (" & rw("OtherAllergy") & ") ", VbStrConv.ProperCase)) & "</td>")
                sb.AppendLine("   </tr>")
                count = count + 1
            Next
            If dtOAAllergy.Rows.Count > 0 Then
                sb.AppendLine(" </table>")
            End If

            _Details = _Details.Replace("[Allergies]", sb.ToString())
            ' The fully substituted template is written into PrintAreaDiv only at the end, so an
            ' exception anywhere above leaves the print area unchanged.
            PrintAreaDiv.InnerHtml = _Details
        Catch ex As Exception
            ' Errors are only logged with the method name and request URL; no message is shown to
            ' the user here.
            Dim _GenFun As New GenFunction
            _GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Function
#End Region
End Class
