' Builds the printable post-operative orders sheet for the in-patient number given in the request,
' and shows it in the page's print area. It reads an HTML template from the site's html folder and
' passes it to the hospital-information and patient-detail helpers. It then loads the
' prescriptions, keeps only the Post-Op rows, and groups them by their exact prescription
' timestamp. Each group gets a date row, a time row and one row per medicine. Multi-frequency
' medicines take their dose and frequency lines from a second, multi-dosage table looked up by
' item code. The finished table replaces the template's [PrescDetails] placeholder.
Imports SautinSoft.RtfToHtml
Imports System.Text
Imports System.Data
Imports System.IO
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.WebService
Imports System.Web.Services.Protocols
Imports System.Web.Script.Serialization
Imports Cylaza.Mediware.PdfGenerator.CasHtmlToPdf
Imports Cylaza.Mediware.PdfGenerator
Imports System.Web.UI.HtmlControls

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "Print Post Op orders "
    Private Function LoadPostOPOrderSchedule() As String
        Dim htmlreader As StreamReader
        Dim PrintBody As New StringBuilder
        Dim objIPPrescMast As New Cylaza.Sysatro.CAS.Domain.IPPrescriptionBLL
        Dim dtPresc, dtMultiFremultiPeriod As New DataTable
        Dim dRows() As DataRow
        Dim ordeTime As New DateTime
        Dim htmlCode As String = ""
        Dim objgen As New GenFunction
        Dim filePath As String
        Dim fn As FileInfo
        'To read the source directory
        filePath = Server.MapPath("~") & "\html\"
        fn = New FileInfo(filePath & "PostOpOrders.html")
        htmlreader = fn.OpenText()
        ' The template text is HTML-decoded before any placeholder is replaced, so the table
        ' inserted later is not decoded again.
        htmlCode = Server.HtmlDecode((htmlreader.ReadToEnd()))
        htmlreader.Close()
        objgen.HospitalInformation(htmlCode, "")
        PatientDetails(htmlCode)
        PrintBody.AppendLine("<table class='TableData' style='width:100%;'>")
        dtPresc = objIPPrescMast.LoadPrescription(0, Request("IPNo"), "", "", "", "Y", "N", "N", "", "", "N")
        ' Select filters on the Presctype column. CopyToDataTable is only reached when at least
        ' one row matched, because it throws on an empty row array.
        If dtPresc.Select("Presctype='Post-Op'", "").Length > 0 Then
            dtPresc = dtPresc.Select("Presctype='Post-Op'", "").CopyToDataTable
            ' The multi-dosage rows are loaded only when Post-Op rows exist, and are used later
            ' only for rows flagged MultipleFreq.
            dtMultiFremultiPeriod = objIPPrescMast.LoadMultiDosage(0, Request("IPNo"))
        Else
            ' Emptying the table sends control to the "Post Op Orders not found" branch below.
            dtPresc.Clear()
        End If
        If Not dtPresc Is Nothing AndAlso dtPresc.Rows.Count > 0 Then
            Dim dtDatesToGoupBy As New DataTable
            dtDatesToGoupBy.Columns.Add("IPDate", System.Type.GetType("System.String"))
            ' Collects one formatted timestamp per prescription into a one-column table. That
            ' table becomes the list of groups the rows are printed under.
            For i = 0 To dtPresc.Rows.Count - 1
                Dim dr3 As DataRow = dtPresc.NewRow()
                Dim dr4 As DataRow = dtDatesToGoupBy.NewRow()
                Dim strdate3 As DateTime
                Dim PrescDate As String
                objgen.ConvertToDate(dtPresc.Rows(i)("PrescDate"), strdate3, "dd/MM/yyyy hh:mm:ss tt")
                PrescDate = strdate3.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                If dtDatesToGoupBy.Columns("IPDate").ToString.Contains(PrescDate) Then
                    Continue For
                Else
                    dr4.Item("IPDate") = strdate3.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                    dtDatesToGoupBy.Rows.Add(dr4)
                End If
            Next
            ' ToTable with distinct=True removes repeated timestamps. For example, three orders
            ' all written at 05/03/2024 10:15:00 AM produce a single IPDate row, so they print
            ' under one header.
            Dim dtDates As DataTable = dtDatesToGoupBy.DefaultView.ToTable(True, "IPDate")
            ' RecordCount numbers medicines across the whole sheet and is not reset per date
            ' group.
            Dim RecordCount As Integer = 1
            PrintBody.AppendLine("<tr>")
            PrintBody.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'>Date</td>")
            PrintBody.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Sl.No</td>")
            PrintBody.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Medicine Name</td>")
            PrintBody.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Dosage</td>")
            PrintBody.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> UOM</td>")
            PrintBody.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Frequency</td>")
            PrintBody.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Period</td>")
            PrintBody.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;text-align:right;'> Qty</td>")
            PrintBody.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Status</td>")
            PrintBody.AppendLine("</tr>")
            For Each row1 As DataRow In dtDates.Rows
                Dim strdate As DateTime
                ' Each distinct timestamp is parsed back to a DateTime, so it can be compared with
                ' each prescription's own parsed date.
                objgen.ConvertToDate(row1("IPDate"), strdate, "dd/MM/yyyy hh:mm:ss tt")
                PrintBody.AppendLine("<tr>")
                PrintBody.AppendLine("<td class='TableData' style='font-weight: bold; color :red;'>" & strdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</td>")
                PrintBody.AppendLine("</tr>")
                Dim index As Integer = 0
                ' Every Post-Op row is scanned for every timestamp. A row is printed only under
                ' the group whose timestamp matches it to the second.
                For Each row As DataRow In dtPresc.Rows
                    Dim strdate2 As DateTime
                    objgen.ConvertToDate(row("PrescDate"), strdate2, "dd/MM/yyyy hh:mm:ss tt")
                    ' Both sides are formatted with the same invariant pattern, so the match
                    ' ignores fractions of a second and culture settings.
                    If strdate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) = strdate2.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) Then
                        ' index counts the rows printed so far in the current group. The first
                        ' match always prints the time sub-header.
                        If index = 0 Then
                            PrintBody.AppendLine("<tr>")
                            PrintBody.AppendLine("<td class='TableData' style='font-weight: bold; color :rgb(196, 192, 101);'>" & strdate2.ToString("hh:mm:ss tt") & "</td>")
                            PrintBody.AppendLine("</tr>")
                        Else
                            If index > 0 And dtPresc.Rows(index)("PrescDate") = row("PrescDate") Then

                            ElseIf ordeTime = strdate2 Then

                            Else
                                PrintBody.AppendLine("<tr>")
                                PrintBody.AppendLine("<td class='TableData' style='font-weight: bold;color:rgb(196, 192, 101);'>" & strdate2.ToString("hh:mm:ss tt") & " </td>")
                                PrintBody.AppendLine("</tr>")
                            End If
                        End If
                        index = index + 1
                        ordeTime = strdate2
                        PrintBody.AppendLine("<tr>")
                        PrintBody.AppendLine("<td></td>")
                        PrintBody.AppendLine("<td>" & RecordCount & "</td>")
                        PrintBody.AppendLine("<td> " & HttpUtility.HtmlEncode(Convert.ToString(row("MedicineName"))) & "</td>")
                        Dim dose As Double = 0
                        ' Val turns a non-numeric dosage into 0, and a DBNull dosage is also shown
                        ' as 0.
                        If Not IsDBNull(row("Dosage")) Then dose = Val(row("Dosage")) Else dose = 0
                        ' MultipleFreq is compared with the string "true". Only then are dose and
                        ' frequency built from the multi-dosage rows.
                        If Not IsDBNull(row("MultipleFreq")) AndAlso row("MultipleFreq") = "true" Then
                            If Not dtMultiFremultiPeriod Is Nothing AndAlso dtMultiFremultiPeriod.Rows.Count > 0 Then
                                ' Multi-dosage rows are matched on ItemCode, which is concatenated
                                ' into the filter expression.
                                dRows = dtMultiFremultiPeriod.Select("ItemCode='" & row("ItemCode") & "'", "")
                            End If
                            Dim PresMed As String = ""
                            Dim dose2 As String = ""
                            Dim MultiDose As Boolean = True
                            If Not dRows Is Nothing Then
                                Dim DRowsCount As Integer = 0
                                For Each dRow As DataRow In dRows
                                    Dim s As String = ""
                                    If DRowsCount = 0 Then
                                        ' Each multi-dosage row adds one HTML-encoded line made
                                        ' from the columns at positions 7, 3 and 5, ended by a
                                        ' line break.
                                        PresMed = HttpUtility.HtmlEncode(Convert.ToString(dRow(7))) & " " & HttpUtility.HtmlEncode(Convert.ToString(dRow(3))) & " " & HttpUtility.HtmlEncode(Convert.ToString(dRow(5))) & "<br />"
                                    Else
                                        PresMed = PresMed & HttpUtility.HtmlEncode(Convert.ToString(dRow(7))) & "  " & HttpUtility.HtmlEncode(Convert.ToString(dRow(3))) & "  " & HttpUtility.HtmlEncode(Convert.ToString(dRow(5))) & "<br />"
                                    End If
                                    DRowsCount = DRowsCount + 1
                                    ' One multi-dosage row with a dose that is zero, negative or
                                    ' non-numeric turns off the stacked dose display for the whole
                                    ' medicine.
                                    If Val(dRow("dose")) <= 0 Then
                                        MultiDose = False
                                    End If
                                    dose2 = dose2 & HttpUtility.HtmlEncode(Convert.ToString(dRow("Dose"))) & "<br />"
                                Next
                            End If
                            ' With all doses positive, the cell lists each row's dose on its own
                            ' line. Otherwise it falls back to the single Dosage value.
                            If MultiDose Then
                                PrintBody.AppendLine("<td class='TableData'>" & dose2 & "</td>")
                                If Not IsDBNull(row("UOM")) Then
                                    PrintBody.AppendLine("<td class='TableData'>" & HttpUtility.HtmlEncode(StrConv(row("UOM"), vbProperCase)) & "</td>")
                                Else
                                    PrintBody.AppendLine("<td class='TableData'></td>")
                                End If
                            Else
                                PrintBody.AppendLine("<td class='TableData'>" & dose & "</td>")
                                PrintBody.AppendLine("<td class='TableData'>" & HttpUtility.HtmlEncode(StrConv(Convert.ToString(row("UOM")), vbProperCase)) & "</td>")
                            End If
                            ' The stacked lines from the multi-dosage rows fill the Frequency
                            ' column for this medicine.
                            PrintBody.AppendLine("<td class='TableData'>" & PresMed & "</td>")
                        Else
                            PrintBody.AppendLine("<td class='TableData'>" & dose & "</td>")
                            If Not IsDBNull(row("UOM")) Then
                                PrintBody.AppendLine("<td class='TableData'>" & HttpUtility.HtmlEncode(StrConv(row("UOM"), vbProperCase)) & "</td>")
                            Else
                                PrintBody.AppendLine("<td class='TableData'></td>")
                            End If
                            ' A single-frequency medicine shows its own Frequency value, or an
                            ' empty cell for DBNull.
                            PrintBody.AppendLine("<td class='TableData'>" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(row("Frequency")), "", row("Frequency")))) & "</td>")
                        End If
                        ' Period and its type description are joined with a space. A DBNull part
                        ' becomes empty, so only a space may remain.
                        PrintBody.AppendLine("<td class='TableData'>" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(row("Period")), "", row("Period")))) & " " & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(row("PeriodTypeDesc")), "", row("PeriodTypeDesc")))) & "</td>")
                        PrintBody.AppendLine("<td style='text-align:right;'> " & HttpUtility.HtmlEncode(Convert.ToString(row("Total_Qty"))) & "</td>")
                        Dim drugstatus As String = ""
                        If Not IsDBNull(row("Status")) Then
                            ' Numeric status codes 1 to 5 map to display labels. Any other code,
                            ' or DBNull, leaves the Status cell blank.
                            If row("Status") = 2 Then
                                drugstatus = "Continue"
                            ElseIf row("Status") = 1 Then
                                drugstatus = "Stop"
                            ElseIf row("Status") = 3 Then
                                drugstatus = "Stop After Course"
                            ElseIf row("Status") = 4 Then
                                drugstatus = "Stat & Continue"
                            ElseIf row("Status") = 5 Then
                                drugstatus = "Stat"
                            Else
                                drugstatus = ""
                            End If
                        End If
                        PrintBody.AppendLine("<td> " & drugstatus & "</td>")
                        PrintBody.AppendLine("</tr>")
                        ' The serial number goes up only after a medicine row has been written.
                        RecordCount = RecordCount + 1
                    End If
                Next
            Next
        Else
            PrintBody.AppendLine("<tr>")
            PrintBody.AppendLine("<td>Post Op Orders not found</td>")
            PrintBody.AppendLine("</tr>")
        End If
        PrintBody.AppendLine("</table>")
        ' The finished table, including the not-found row when there is no data, replaces the
        ' template's [PrescDetails] placeholder.
        htmlCode = htmlCode.Replace("[PrescDetails]", PrintBody.ToString)
        ' The merged HTML is written into the PrintAreaDiv container, which is how the sheet
        ' reaches the page.
        PrintAreaDiv.InnerHtml = htmlCode
    End Function
#End Region
End Class
