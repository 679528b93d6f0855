' Renders an inpatient's prescriptions as one HTML table string for the print preview page.
' LoadIPPrescriptions first reads the hospital settings. It then fetches prescription rows and
' their multi-dosage rows through IPPrescriptionBLL. A date-range query is used when the hidden
' fields hidFdte and hidTdte both hold values, and the hidOpnKey query is used otherwise. Rows are
' grouped by their full prescription timestamp, and each group is written as a date row, a time
' row and one numbered line per medicine. The AutoDrugSChedule setting decides whether Period and
' Qty columns appear, and the header and the data rows test it the same way so they stay aligned.
#Region " Imports... "

Imports System.Data
Imports System.Data.SqlClient
Imports System.DBNull
Imports System.IO
Imports System.Web.HttpServerUtility
Imports System.Web.UI.WebControls
Imports System.Text
Imports System.Web
Imports SautinSoft

#End Region

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns the markup of one complete table element that is opened and closed here; when there
    ''' are no rows, it holds a single "not found" row.
    ''' </summary>
    Private Function LoadIPPrescriptions(ByVal Fdate As String, ByVal Tdate As String)
        Dim PresCriptionslist As StringBuilder = New StringBuilder

        Dim PrescDetdt As DataTable
        Dim oIPprescription As Cylaza.Sysatro.CAS.Domain.IPPrescriptionBLL
        oIPprescription = New Cylaza.Sysatro.CAS.Domain.IPPrescriptionBLL
        PrescDetdt = New DataTable
        Dim ObjFun As GenFunction
        Dim OldPresdate, PrescDate As Date
        Dim MultiPrescDet As DataTable = New DataTable
        ObjFun = New GenFunction

        Dim htmlData As String = ""
        Dim sHTMLFilePath As String
        ' MapPath("~") gives the application root on disk, so the template is read from its html
        ' subfolder; if that file is missing, OpenText throws before any table markup is built.
        sHTMLFilePath = Server.MapPath("~") & "\html\"
        Dim objFile As FileInfo
        objFile = New FileInfo(sHTMLFilePath & "IpInvestigationSlip.html")
        Dim SR As StreamReader = objFile.OpenText()
        ' HtmlDecode turns entities such as &lt; in the stored template back into literal
        ' characters before the text is kept in htmlData.
        htmlData = Server.HtmlDecode(SR.ReadToEnd())
        SR.Close()
        ' The opening tag is written before the branch, so the found and not-found paths share one
        ' table, which the final AppendLine closes.
        PresCriptionslist.AppendLine("<table class='TableData' style='width:100%;'>")

        Dim objHosCtl As Cylaza.Sysatro.CAS.Core.HospitalSettingsDto = New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
        Dim settBll As Cylaza.Sysatro.CAS.Domain.SettingsBLL = New Cylaza.Sysatro.CAS.Domain.SettingsBLL
        ' The settings are read once here; AutoDrugSChedule is passed to the default query and
        ' later decides the Period and Qty columns.
        objHosCtl = settBll.GetHospitalSettings

        ' Both hidden dates must be non-empty for the range query. If either is blank, the code
        ' falls back to the hidOpnKey lookup, and the multi-dosage query then gets hidOpnKey
        ' instead of 0.
        If hidFdte.Value <> "" And hidTdte.Value <> "" Then
            PrescDetdt = oIPprescription.LoadLastPrescriptions(Request("PT_NO"), Request("IPNo"), hidFdte.Value, hidTdte.Value)
            MultiPrescDet = oIPprescription.LoadMultiDosage(0, Request("IPNo"))
        Else
            PrescDetdt = oIPprescription.LoadPrescription(hidOpnKey.Value, Request("IPNo"), "", "", "", "Y", "N", "N", Request("CallFrom"), "", objHosCtl.AutoDrugSChedule)
            MultiPrescDet = oIPprescription.LoadMultiDosage(hidOpnKey.Value, Request("IPNo"))
        End If

        ' A null table and an empty table both lead to the "Prescriptions not found" row.
        If PrescDetdt IsNot Nothing AndAlso PrescDetdt.Rows.Count > 0 Then
            'Datewise Separation
            Dim dtSep As New DataTable, dtfinal As DataTable
            ' dtSep collects one string per prescription row in the invariant "dd/MM/yyyy hh:mm:ss
            ' tt" form, so grouping is by exact second and not by day.
            dtSep.Columns.Add("IPDate", Type.GetType("System.String"))

            Dim i As Integer
            Dim sdate As String
            For i = 0 To PrescDetdt.Rows.Count - 1
                Dim drSep, dfNew As DataRow
                drSep = PrescDetdt.NewRow
                dfNew = dtSep.NewRow
                ' The same pattern is used for parsing and for formatting, so the string keys
                ' built here match the ones compared inside the render loop.
                ObjFun.ConvertToDate(PrescDetdt.Rows(i)("PrescDate"), PrescDate, "dd/MM/yyyy hh:mm:ss tt")
                sdate = PrescDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                If dtSep.Columns("IPDate").ToString.Contains(sdate) = True Then
                Else
                    dfNew.Item("IPDate") = PrescDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                    dtSep.Rows.Add(dfNew)
                End If
            Next
            ' ToTable with distinct set to True drops repeated timestamps and keeps first-seen
            ' order; for example, rows at 10:15:00 AM, 10:15:00 AM and 06:00:00 PM on one day give
            ' two groups.
            dtfinal = dtSep.DefaultView.ToTable(True, "IPDate")

            ' p is the serial number and is not reset per group, so numbering runs 1, 2, 3 across
            ' all dates.
            Dim p As Integer = 1

            PresCriptionslist.AppendLine("<tr>")
            PresCriptionslist.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'>Date</td>")
            PresCriptionslist.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Sl.No</td>")
            PresCriptionslist.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Medicine Name</td>")
            PresCriptionslist.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Dosage</td>")
            PresCriptionslist.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> UOM</td>")
            PresCriptionslist.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Frequency</td>")
            ' The Period and Qty headers appear only when AutoDrugSChedule is "N".
            If objHosCtl.AutoDrugSChedule = "N" Then
                PresCriptionslist.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Period</td>")
                PresCriptionslist.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;text-align:right;'> Qty</td>")
            End If
            PresCriptionslist.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;'> Status</td>")
            PresCriptionslist.AppendLine("</tr>")

            For Each drow As DataRow In dtfinal.Rows
                Dim newDate As Date
                Dim OldDate As Date
                ObjFun.ConvertToDate(drow("IPDate"), newDate, "dd/MM/yyyy hh:mm:ss tt")
                PresCriptionslist.AppendLine("<tr>")
                ' Each group opens with a one-cell row that holds only the day part, in red, so
                ' two groups on the same day repeat the same date.
                PresCriptionslist.AppendLine("<td class='TableData' style='font-weight: bold; color :red;'>" & newDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</td>")
                PresCriptionslist.AppendLine("</tr>")

                ' presCk counts the rows matched in the current group and decides when the time
                ' row is printed.
                Dim presCk As Integer = 0
                For Each Row As DataRow In PrescDetdt.Rows
                    ObjFun.ConvertToDate(Row("PrescDate"), OldDate, "dd/MM/yyyy hh:mm:ss tt")
                    ' Every prescription row is scanned again for each group by comparing
                    ' formatted strings, so n rows in g groups cost n×g conversions.
                    If newDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) = OldDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) Then

                        ' The first match in a group prints its time; after that, a row whose time
                        ' equals OldPresdate, the time of the previous matched row, adds no
                        ' further time row.
                        If (presCk = 0) Then
                            PresCriptionslist.AppendLine("<tr>")
                            PresCriptionslist.AppendLine("<td class='TableData' style='font-weight: bold; color :rgb(196, 192, 101);'>" & OldDate.ToString("hh:mm:ss tt") & "</td>")
                            PresCriptionslist.AppendLine("</tr>")
                        ElseIf presCk > 0 And PrescDetdt.Rows(presCk)("PrescDate") = Row("PrescDate") Then

                        ElseIf OldPresdate = OldDate Then

                        Else
                            PresCriptionslist.AppendLine("<tr>")
                            PresCriptionslist.AppendLine("<td class='TableData' style='font-weight: bold;color:rgb(196, 192, 101);'>" & OldDate.ToString("hh:mm:ss tt") & " </td>")
                            PresCriptionslist.AppendLine("</tr>")
                        End If
                        presCk = presCk + 1
                        OldPresdate = OldDate

                        PresCriptionslist.AppendLine("<tr>")
                        ' The first cell stays empty so the medicine columns sit under their
                        ' headers, below the Date column.
                        PresCriptionslist.AppendLine("<td></td>")
                        PresCriptionslist.AppendLine("<td>" & p & "</td>")
                        PresCriptionslist.AppendLine("<td> " & Server.HtmlEncode(Convert.ToString(Row("MedicineName"))) & "</td>")
                        Dim dos As Double = 0
                        ' Val reads the leading numeric part of the value, so "2.5 ml" gives 2.5
                        ' and text with no leading digits gives 0; a null value also gives 0.
                        If IsDBNull(Row("Dosage")) = False Then
                            dos = Val(Row("Dosage"))
                        Else
                            dos = 0
                        End If

                        ' When this flag reads as "true", the dosage and frequency come from the
                        ' matching multi-dosage rows instead of the single Dosage and Frequency
                        ' fields.
                        If IsDBNull(Row("MultipleFreq")) = False AndAlso Row("MultipleFreq") = "true" Then
                            Dim drFil As DataRow()
                            If MultiPrescDet IsNot Nothing AndAlso MultiPrescDet.Rows.Count > 0 Then
                                ' Select filters the multi-dosage rows by this row's ItemCode.
                                drFil = MultiPrescDet.Select("ItemCode='" & Row("ItemCode") & "'", "")
                            End If
                            Dim f1 As String = ""
                            Dim f2 As String = ""
                            Dim doseChk As Boolean = True
                            If drFil IsNot Nothing Then
                                Dim x As Integer = 0
                                For Each drFil1 As DataRow In drFil
                                    Dim Sp As String = ""

                                    If (x = 0) Then
                                        ' Each multi-dosage row adds columns 7, 3 and 5 to the
                                        ' frequency text, one line per row ended by <br />; later
                                        ' lines put double spaces between the parts.
                                        f1 = Server.HtmlEncode(Convert.ToString(drFil1.Item(7))) & " " & Server.HtmlEncode(Convert.ToString(drFil1.Item(3))) & " " & Server.HtmlEncode(Convert.ToString(drFil1.Item(5))) & "<br />"

                                    Else

                                        f1 = f1 & Server.HtmlEncode(Convert.ToString(drFil1.Item(7))) & "  " & Server.HtmlEncode(Convert.ToString(drFil1.Item(3))) & "  " & Server.HtmlEncode(Convert.ToString(drFil1.Item(5))) & "<br />"

                                    End If
                                    x = x + 1
                                    ' Val of Dose is 0 for blank or non-numeric text, so one such
                                    ' row clears doseChk and the dosage cell falls back to the
                                    ' single value.
                                    If Val(drFil1("dose")) > 0 Then

                                    Else
                                        doseChk = False


                                    End If

                                    ' f2 stacks the doses so they line up with the f1 lines; for
                                    ' example, doses "1" and "0.5" give "1<br />0.5<br />".
                                    f2 = f2 & Server.HtmlEncode(Convert.ToString(drFil1("Dose"))) & "<br />"
                                Next

                            End If


                            ' When every dose is positive, the stacked doses are shown; if drFil
                            ' holds no rows, doseChk stays True and the dosage cell is empty.
                            If doseChk = True Then
                                PresCriptionslist.AppendLine("<td class='TableData'>" & f2 & "</td>")
                                If IsDBNull(Row("UOM")) = False Then
                                    ' StrConv with vbProperCase capitalises each word, so "TABLET"
                                    ' becomes "Tablet".
                                    PresCriptionslist.AppendLine("<td class='TableData'>" & Server.HtmlEncode(StrConv(Row("UOM"), vbProperCase)) & "</td>")

                                Else
                                    PresCriptionslist.AppendLine("<td class='TableData'></td>")

                                End If
                            Else
                                ' In this branch, Convert.ToString turns a null UOM into an empty
                                ' string, so no separate null check is needed.
                                PresCriptionslist.AppendLine("<td class='TableData'>" & dos & "</td>")
                                PresCriptionslist.AppendLine("<td class='TableData'>" & Server.HtmlEncode(StrConv(Convert.ToString(Row("UOM")), vbProperCase)) & "</td>")

                            End If

                            ' In this branch, f1 fills the Frequency column, which keeps the same
                            ' cell count as the single-frequency path.
                            PresCriptionslist.AppendLine("<td class='TableData'>" & f1 & "</td>")


                        Else
                            PresCriptionslist.AppendLine("<td class='TableData'>" & dos & "</td>")

                            If IsDBNull(Row("UOM")) = False Then
                                PresCriptionslist.AppendLine("<td class='TableData'>" & Server.HtmlEncode(StrConv(Row("UOM"), vbProperCase)) & "</td>")

                            Else
                                PresCriptionslist.AppendLine("<td class='TableData'></td>")

                            End If
                            ' IIf evaluates both arguments, but reading a null cell only returns
                            ' DBNull, so the null case safely yields an empty string.
                            PresCriptionslist.AppendLine("<td class='TableData'>" & Server.HtmlEncode(Convert.ToString(IIf(IsDBNull(Row("Frequency")), "", Row("Frequency")))) & "</td>")

                        End If


                        ' This is the same test as the header uses, so the Period and Qty cells
                        ' appear exactly when their headers do.
                        If objHosCtl.AutoDrugSChedule = "N" Then
                            ' The period and its type description are joined with a space; for
                            ' example, 5 and "Days" give "5 Days".
                            PresCriptionslist.AppendLine("<td class='TableData'>" & Server.HtmlEncode(Convert.ToString(IIf(IsDBNull(Row("Period")), "", Row("Period")))) & " " & Server.HtmlEncode(Convert.ToString(IIf(IsDBNull(Row("PeriodTypeDesc")), "", Row("PeriodTypeDesc")))) & "</td>")
                            PresCriptionslist.AppendLine("<td style='text-align:right;'> " & Server.HtmlEncode(Convert.ToString(Row("Total_Qty"))) & "</td>")

                        End If

                        ' A null status skips the comparisons, and a code outside 1 to 5 leaves
                        ' the label empty; the cell is still written so the row keeps its width.
                        Dim status As String = ""
                        If IsDBNull(Row("Status")) = False Then
                            If Row("Status") = 2 Then
                                status = "Continue"
                            ElseIf Row("Status") = 1 Then
                                status = "Stop"
                            ElseIf Row("Status") = 3 Then
                                status = "Stop After Course"
                            ElseIf Row("Status") = 4 Then
                                status = "Stat & Continue"
                            ElseIf Row("Status") = 5 Then
                                status = "Stat"
                            Else
                                status = ""
                            End If
                        End If
                        PresCriptionslist.AppendLine("<td> " & status & "</td>")
                        PresCriptionslist.AppendLine("</tr>")

                        ' p advances only after a medicine row is written, so date and time rows
                        ' take no number.
                        p = p + 1

                    End If
                Next
            Next
        Else
            ' When no prescriptions come back, a single-cell row replaces both the header and the
            ' data rows.
            PresCriptionslist.AppendLine("<tr>")
            PresCriptionslist.AppendLine("<td>Prescriptions not found</td>")
            PresCriptionslist.AppendLine("</tr>")

        End If
        ' The table is closed on both paths, so the returned markup is always one complete table.
        PresCriptionslist.AppendLine("</table>")

        Return PresCriptionslist.ToString

    End Function

End Class
