Imports System.IO
Imports System.Text
Imports Cylaza.Sysatro.CAS.Domain

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the lab-result part of the print preview as one HTML string from query-string values.
    ''' It reads Fdate and Tdate (dd/MM/yyyy), PT_NO, DoCode, optional pdcode and Bmcslno lists,
    ''' ViewType and Order, and loads result rows through LabResultBLL. It then sorts those rows and
    ''' renders each one by its PDC_REPTYPE code. Codes I, N and X share a running table per group;
    ''' every other rendered code writes its own block after a NIXString call. The caller gets the
    ''' joined markup, "" when nothing was selected, or Nothing when a date fails to parse.
    ''' </summary>
    Private Function LoadLabResult() As String
        Dim objLabResultBLL As New LabResultBLL
        Dim sqlPgCode As String = ""
        ' Numbers the type-I normal-value entries written into one cell. It is reset for each
        ' result row, so a line break goes only between entries of the same cell.
        Dim iNormCount As Integer = 1
        Dim LabDate As Date
        ' Starts as an empty table, so without a date range the Rows.Count test below sees 0 and
        ' nothing is rendered.
        Dim dtLabTests As New DataTable
        Dim dtNormvalues As New DataTable
        Dim dtOtherTests As New DataTable
        Dim dtGlucoseTests As New DataTable
        Dim FromDate, ToDate As Date
        Dim rows() As DataRow
        Dim NormRows() As DataRow
        Dim i, j As Integer
        Dim clsFunctions As New ClassDbFunctions
        Dim dtDiffTests As New DataTable
        Dim dtMicrobiologyTests As New DataTable
        Dim fields As String = ""
        ' One StringBuilder is shared by every non-table case. Each case clears it before building
        ' its block; otherwise the previous row's block would be emitted again.
        Dim sbFields As New StringBuilder
        Dim dtFreefotmTests As New DataTable
        Dim dtFormTests As New DataTable
        Dim sqlpdcode As String = ""
        Dim sqlBmcSlno As String = ""
        Dim isProvisional As Boolean = False
        Dim strProvisional As String = ""
        Dim strProvisionalCls As String = ""
        ' Counts the I/N/X result rows emitted so far. It is passed to NIXString before every
        ' group heading, before every non-table block and once after the loop. A value of 0 makes
        ' the next I/N/X row open a fresh table header.
        Dim ColspanVariant As Integer = 0
        ' Holds the PG_CODE of the last rendered row. Starting at "" makes the first row count as
        ' a new group, unless its PG_CODE is itself empty.
        Dim sqlOldPGGroup As String = ""
        Dim sqlDateTime As String

        ' In VB a missing query value (Nothing) compares equal to "", so an absent Fdate or Tdate
        ' skips loading entirely. dtLabTests then stays an empty table, the rendering block below
        ' is skipped, and the function returns "".
        If Request("Fdate") <> "" And Request("Tdate") <> "" Then
            ' Both bounds must parse as dd/MM/yyyy. On the first failure the function exits
            ' without assigning its result, so the caller receives Nothing rather than an empty
            ' string.
            If Not clsFunctions.ConvertToDate(Request("Fdate"), FromDate, "dd/MM/yyyy") Then
                Exit Function
            End If
            If Not clsFunctions.ConvertToDate(Request("Tdate"), ToDate, "dd/MM/yyyy") Then
                Exit Function
            End If
            ' Only the patient number, the parsed date range and DoCode vary here; every other
            ' argument is fixed. Any narrowing by test or sample happens in memory below.
            dtLabTests = objLabResultBLL.GetLabResults(Request("PT_NO"), FromDate, ToDate, "", "", "", "", Request("DoCode"), "N", 0, "", 0, "")

            ' An optional pair of comma-separated lists narrows the rows. Each comma becomes ','
            ' so the list fits inside the quotes of a DataTable IN filter: "A1,B2" becomes pd_code
            ' in ('A1','B2'). The two lists are matched independently, so a row passes when its
            ' pd_code is in the first list and its bmc_slno is in the second, not only as listed
            ' pairs.
            If Request("pdcode") <> "" Then
                sqlpdcode = Request("pdcode").Replace(",", "','")
                sqlBmcSlno = Request("Bmcslno").Replace(",", "','")
                Dim selRows() As DataRow = dtLabTests.Select("pd_code in ('" & sqlpdcode & "') and bmc_slno in ('" & sqlBmcSlno & "')", "")
                ' CopyToDataTable throws on an empty sequence, so an empty match is replaced by
                ' Clone instead. Clone keeps the schema with no rows, and the later Rows.Count
                ' test then skips rendering.
                If selRows.Length > 0 Then
                    dtLabTests = selRows.CopyToDataTable
                Else
                    dtLabTests = dtLabTests.Clone()
                End If
            End If

            ' ViewType picks the sort order. G and P both order by PGN_ORDER, then PGC_DESC,
            ' TGN_NO and PDN_ORDER; P adds PD_CODE as a last tiebreak. The sort decides both the
            ' output order and where group headings appear, because a heading is written whenever
            ' PG_CODE differs from the previous row's.
            If Request("ViewType") = "G" Then
                rows = dtLabTests.Select("", "PGN_ORDER, PGC_DESC, TGN_NO, PDN_ORDER", DataViewRowState.CurrentRows)
            ElseIf Request("ViewType") = "P" Then
                rows = dtLabTests.Select("", "PGN_ORDER, PGC_DESC,TGN_NO,PDN_ORDER,PD_CODE", DataViewRowState.CurrentRows)
            ElseIf Request("ViewType") = "D" Then
                ' For D, Order=1 sorts by group and puts PD_CODE ahead of TGN_NO. Any other Order
                ' lists the newest collection (BMD_COLL descending) first. In that case rows of
                ' one group can be split apart, and the group heading is written again each time
                ' the group recurs.
                If Request("Order") = "1" Then
                    rows = dtLabTests.Select("", "PGN_ORDER ASC,PGC_DESC ASC,PDN_ORDER ASC,PD_CODE ASC, TGN_NO ASC ", DataViewRowState.CurrentRows)
                Else
                    rows = dtLabTests.Select("", "BMD_COLL Desc,PGN_ORDER,TGN_NO,PDN_ORDER ", DataViewRowState.CurrentRows)
                End If
            End If

        End If
        'Printing Results
        If dtLabTests.Rows.Count > 0 Then
            ' Rows are processed strictly in sorted order, and sqlOldPGGroup and ColspanVariant
            ' carry over from one row to the next. The markup for each row therefore depends on
            ' which row was rendered before it.
            For i = 0 To rows.Length - 1

                ' A TSC_CHECKED value of P marks the result as provisional. The badge span goes in
                ' front of the result value, and the class and title attributes go on the I/N/X
                ' table row. Any other value clears both strings, so nothing carries over from the
                ' previous row.
                If rows(i)("TSC_CHECKED") = "P" Then
                    strProvisional = "<span class='Provisional' title='Provisional Result'>P</span>"
                    strProvisionalCls = "class='ProvisionalColor' title='Provisional Result' "
                    isProvisional = True
                Else
                    strProvisional = ""
                    strProvisionalCls = ""
                End If
                sqlPgCode = rows(i)("PG_CODE")

                ' This first Select only filters. Using ToString turns a DBNull type into "",
                ' which falls to Case Else. Unlisted codes skip the row through Continue For
                ' before sqlOldPGGroup is updated, so a skipped row never changes the group that
                ' the next row compares against.
                Select Case rows(i)("PDC_REPTYPE").ToString
                    Case "I", "N", "X"
                    Case "H", "J", "K", "M", "C", "G", "D", "P", "L", "F", "R", "S", "Y", "E", "U"
                    Case Else
                        Continue For
                End Select


                ' This Select compares the raw column value. That works because the filter above
                ' already guaranteed the value is one of the listed codes.
                Select Case rows(i)("PDC_REPTYPE")
                    Case "I", "N", "X"

                        ' On a group change, NIXString gets the running row count before the new
                        ' group's PGC_DESC heading is written. Whatever it emits for the previous
                        ' group therefore comes ahead of the new heading.
                        If sqlPgCode <> sqlOldPGGroup Then
                            fields = fields + NIXString(ColspanVariant, "")
                            fields = fields + "<div  ><b>" & rows(i)("PGC_DESC") & "</b></div><br/>"
                        End If
                        ' The test-group caption, a LabTable wrapper and a table with six column
                        ' headers are opened on a group change or while ColspanVariant is 0.
                        ' ColspanVariant starts at 0, so the first I/N/X row always opens a table,
                        ' even when it continues the previous group. If the group is unchanged and
                        ' ColspanVariant is 0, the caption and header are written without a group
                        ' heading.
                        If sqlPgCode <> sqlOldPGGroup Or ColspanVariant = 0 Then
                            fields = fields + "<div ><b>" & rows(i)("TESTGROUPDESC") & "</b></div>" & "<div id='LabTable' class='InnTable'>" & "<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>" & "<tbody>"

                            fields = fields + "<tr> <td class='TableHead' width='20%'>Date</td><td class='TableHead'width='30%'>Test Name</td>"
                            fields = fields + "<td width='20%' class='TableHead'>Result</td><td width='15%' class='TableHead'>Normal Value</td><td width='10%' class='TableHead'>Unit</td><td width='10%' class='TableHead'>Remarks</td></tr>"
                        End If

                        ' BMD_DATE is shown with seconds, in 12-hour form and the invariant
                        ' culture, so a time of 14:05:00 prints as 02:05:00 PM whatever the server
                        ' locale.
                        LabDate = rows(i)("BMD_DATE")
                        sqlDateTime = LabDate.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)

                        ' Each I/N/X row opens with the date and the PDC_PRINT test name.
                        ' strProvisionalCls adds the provisional class and title when TSC_CHECKED
                        ' is P.
                        fields = fields + "<tr " & strProvisionalCls & "><td class='TableData' nowrap=''>" + sqlDateTime + "</td>" & "<td class='TableData'>" & rows(i)("PDC_PRINT") & "</td>"

                        ' A text result (TSC_RESULT) takes precedence over a numeric one
                        ' (TSN_RESULT) and is printed as-is, with no range colouring. VB And does
                        ' not short-circuit, but DBNull.ToString returns "", so the trim test
                        ' still works for null values.
                        If Not IsDBNull(rows(i)("TSC_RESULT")) And rows(i)("TSC_RESULT").ToString.Trim <> "" Then
                            fields = fields + "<td  class='TableData FB'>" & strProvisional & "" & rows(i)("TSC_RESULT") & "</td>"
                        ElseIf Not IsDBNull(rows(i)("TSN_RESULT")) And rows(i)("TSN_RESULT").ToString.Trim <> "" Then
                            ' The panic check runs first. The numeric result is shown in red with
                            ' the Panic image only when both panic bounds are non-zero and the
                            ' value lies outside them. With panic bounds 2.5 and 6.5, a result of
                            ' 7.1 shows red, while 6.0 fails this test and moves on to the
                            ' normal-range check. If either panic bound is 0, the panic check is
                            ' skipped.
                            If (rows(i)("TSN_RESULT") < rows(i)("panic_from") Or rows(i)("TSN_RESULT") > rows(i)("panic_to")) And (rows(i)("panic_from") <> 0 And rows(i)("panic_to") <> 0) Then
                                If rows(i)("panic_from") <> 0 And rows(i)("panic_to") <> 0 Then
                                    If (rows(i)("TSN_RESULT") < rows(i)("panic_from") Or rows(i)("TSN_RESULT") > rows(i)("panic_to")) Then
                                        ' Val turns the result into a Double, so a stored 5.40
                                        ' prints as 5.4. The optional tsc_resultsymbol follows
                                        ' after two spaces. IIf evaluates both arms; the DBNull
                                        ' test only chooses which one is shown.
                                        fields = fields + "<td  class='TableData FB'>" & strProvisional & "<span  style='color: red;font-weight:bold;font-size:14px;'>" & Val(rows(i)("TSN_RESULT")) & "  " & IIf(IsDBNull(rows(i)("tsc_resultsymbol")), "", rows(i)("tsc_resultsymbol")) & "<img src='../Img/Panic.png' style='vertical-align:sub;height:20px;' title='Panic'>" + "</span>" & "</td>"
                                    Else
                                        fields = fields + "<td  class='TableData FB'>" & strProvisional & "<span  style='color: black;'>" & Val(rows(i)("TSN_RESULT")) & "  " & IIf(IsDBNull(rows(i)("tsc_resultsymbol")), "", rows(i)("tsc_resultsymbol")) & "</span>" + "</td>"
                                    End If
                                Else
                                    fields = fields + "<td  class='TableData FB'>" & strProvisional & "<span  style='color: black;'>" & Val(rows(i)("TSN_RESULT")) & "  " & IIf(IsDBNull(rows(i)("tsc_resultsymbol")), "", rows(i)("tsc_resultsymbol")) & "</span>" + "</td>"
                                End If
                            ElseIf rows(i)("TSN_FROM_NORM") <> 0 And rows(i)("TSN_TO_NORM") <> 0 Then
                                If rows(i)("TSN_RESULT") < rows(i)("TSN_FROM_NORM") Or rows(i)("TSN_RESULT") > rows(i)("TSN_TO_NORM") Then
                                    fields = fields + "<td  class='TableData FB'>" & strProvisional & "<span  style='color: orange;font-weight:bold;font-size:14px;'>" & Val(rows(i)("TSN_RESULT")) & "  " & IIf(IsDBNull(rows(i)("tsc_resultsymbol")), "", rows(i)("tsc_resultsymbol")) & "<img src='../Img/pending.png' style='vertical-align:sub;height:20px;' title='Abnormal'>" + "</span>" & "</td>"
                                Else
                                    fields = fields + "<td  class='TableData FB'>" & strProvisional & "<span  style='color: black;'>" & Val(rows(i)("TSN_RESULT")) & "  " & IIf(IsDBNull(rows(i)("tsc_resultsymbol")), "", rows(i)("tsc_resultsymbol")) & "</span>" + "</td>"
                                End If
                            Else
                                ' A result with no usable panic or normal bounds prints in plain
                                ' black.
                                fields = fields + "<td  class='TableData FB'>" & strProvisional & "<span  style='color: black;'>" & Val(rows(i)("TSN_RESULT")) & "  " & IIf(IsDBNull(rows(i)("tsc_resultsymbol")), "", rows(i)("tsc_resultsymbol")) & "</span>" + "</td>"
                            End If
                        Else
                            ' An empty result cell keeps the row at six columns, matching the
                            ' header.
                            fields = fields + "<td  class='TableData FB'></td>"
                        End If

                        If rows(i)("PDC_REPTYPE") = "I" Then
                            dtNormvalues = objLabResultBLL.GetNormalValue(rows(i)("BMC_SLNO"), "")
                            fields = fields + "<td class='TableData'>"
                            iNormCount = 1
                            ' BMC_CNT is compared as a number and TSC_PDCODESUB as a quoted string
                            ' in the filter expression, both taken from the current result row.
                            NormRows = dtNormvalues.Select("BMC_CNT=" & rows(i)("BMC_CNT").ToString & " and TSC_PDCODESUB='" & rows(i)("TSC_PDCODESUB").ToString & "'", "", DataViewRowState.CurrentRows)
                            For j = 0 To NormRows.Length - 1
                                If NormRows(j)("PDC_REPTYPE").ToString = "I" Then
                                    If Trim(NormRows(j)("IMM_NORMVAL_DESC").ToString) <> "" Then
                                        ' iNormCount counts every type-I entry, including ones
                                        ' without a description, so only the first entry skips the
                                        ' break. If the first entry has no description and the
                                        ' second has one, the second still gets a leading break.
                                        If iNormCount >= 2 Then
                                            fields = fields + " <br/> "
                                        End If
                                        fields = fields & IIf(IsDBNull(NormRows(j)("IMM_NORMVAL_DESC")), "", NormRows(j)("IMM_NORMVAL_DESC") & " ")
                                    End If
                                    If Trim(NormRows(j)("NrcVal").ToString) <> "" Then
                                        fields = fields & IIf(IsDBNull(NormRows(j)("NrcVal")), "", "(" & NormRows(j)("NrcVal") & ") ")
                                    End If
                                    ' A bound of 0 counts as absent. Both bounds positive prints
                                    ' "from - to". Only one positive prints that bound alone, so
                                    ' 13 and 0 gives "13". Both at 0 prints no range.
                                    If NormRows(j)("IMM_NORMVAL_from") > 0 And NormRows(j)("IMM_NORMVAL_to") > 0 Then
                                        fields = fields & NormRows(j)("IMM_NORMVAL_from")
                                        fields = fields + " - "
                                        fields = fields & NormRows(j)("IMM_NORMVAL_to")
                                    ElseIf NormRows(j)("IMM_NORMVAL_from") > 0 And NormRows(j)("IMM_NORMVAL_to") = 0 Then
                                        fields = fields & NormRows(j)("IMM_NORMVAL_from")
                                    ElseIf NormRows(j)("IMM_NORMVAL_from") = 0 And NormRows(j)("IMM_NORMVAL_to") > 0 Then
                                        fields = fields & NormRows(j)("IMM_NORMVAL_to")
                                    End If
                                    iNormCount = iNormCount + 1
                                End If
                            Next
                            ' The cell closes after all matching entries; if the lookup returns
                            ' nothing, the cell stays empty.
                            fields = fields + "</td>"
                        ElseIf Not IsDBNull(rows(i)("TSC_RESULT")) And rows(i)("TSC_RESULT").ToString.Trim <> "" Then
                            fields = fields + "<td class='TableData'>" & IIf(IsDBNull(rows(i)("TSC_NORMAL")), "", rows(i)("TSC_NORMAL")) & "</td>"
                        ElseIf Not IsDBNull(rows(i)("TSN_RESULT")) And rows(i)("TSN_RESULT").ToString.Trim <> "" Then
                            ' For numeric results, the range comes from TSN_FROM_NORM and
                            ' TSN_TO_NORM formatted with "###0.##". This format drops trailing
                            ' zeros, so 3.50 and 5.10 give "3.5-5.1". A negative upper bound shows
                            ' only that bound, and two zero bounds print "0-0".
                            If IsNumeric(rows(i)("TSN_FROM_NORM")) And IsNumeric(rows(i)("TSN_TO_NORM")) Then
                                If rows(i)("TSN_TO_NORM") >= 0 Then
                                    If rows(i)("TSN_FROM_NORM") = 0 Then
                                        fields = fields + "<td class='TableData'>0"
                                    Else
                                        fields = fields + "<td class='TableData'>" & Format(rows(i)("TSN_FROM_NORM"), "###0.##")
                                    End If
                                    fields = fields + "-" & Format(rows(i)("TSN_TO_NORM"), "###0.##") & "</td>"
                                Else
                                    fields = fields + "<td class='TableData'>" & Format(rows(i)("TSN_TO_NORM"), "###0.##") & "</td>"
                                End If
                            Else
                                ' Bounds that are not numeric leave the normal-value cell empty.
                                fields = fields + "<td class='TableData'></td>"
                            End If
                        Else
                            fields = fields + "<td class='TableData'></td>"
                        End If

                        ' TSC_UNITS and TESTREMARKS close the row. ColspanVariant then grows by
                        ' one for each emitted I/N/X row, and that running value is what NIXString
                        ' later receives.
                        fields = fields + "<td class='TableData'>" & rows(i)("TSC_UNITS") & "      </td>" & "<td class='TableData' style='white-space:normal;'>" & rows(i)("TESTREMARKS") & "</td>" & "</tr>"
                        ColspanVariant = ColspanVariant + 1
                    ' For histopathology codes H, J and K, NIXString first gets the running I/N/X
                    ' count. Then one report block is built for each row the lookup returns for
                    ' the sample. Categorize is called inside the loop, so it runs once per
                    ' returned row; with no rows, the block is empty.
                    Case "H", "J", "K"
                        fields = fields + NIXString(ColspanVariant, "")
                        sbFields.Clear()
                        sbFields.Append("")
                        dtOtherTests = objLabResultBLL.GetHistopathology(rows(i)("BMC_SLNO"), "")
                        For j = 0 To dtOtherTests.Rows.Count - 1

                            ' Categorize receives the current and previous group codes before
                            ' sqlOldPGGroup is updated at the end of the iteration. It therefore
                            ' sees the same group change that the I/N/X branch tests.
                            sbFields.Append(Categorize(sqlPgCode, sqlOldPGGroup, rows(i)("PGC_DESC"), rows(i)("BMD_DATE"), rows(i)("PDC_PRINT")))
                            sbFields.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")
                            sbFields.Append("<tr><td class='TableData'>Specimen#:" & dtOtherTests.Rows(j)("HPC_SPECIMEN") & "</td>")
                            sbFields.Append("<td class='TableData'>Received Date:" & dtOtherTests.Rows(j)("HPD_RECVD") & "</td>")
                            sbFields.Append("<td class='TableData'>Reported Date:" & dtOtherTests.Rows(j)("HPD_REPORTON") & "</td></tr></tbody></table>")
                            ' The specimen site, clinical notes, diagnosis, gross and microscopic
                            ' text, and comment are written unformatted into article elements.
                            ' HPC_DIAGNOSIS feeds both the provisional and the final diagnosis
                            ' sections.
                            sbFields.Append("<div class='ReportHeader'>Type of Specimen:</div><br />")
                            sbFields.Append("<div><article>" & dtOtherTests.Rows(j)("HPC_SITETAKEN") & "</article></div>")
                            sbFields.Append("<div class='ReportHeader'>Clinical Details:</div><br />")
                            sbFields.Append("<div ><article>" & dtOtherTests.Rows(j)("HPC_CLINICAL") & "</article></div>")
                            sbFields.Append("<div class='ReportHeader'>Provisional Clinical Diagnosis:</div><br />")
                            sbFields.Append("<div><article>" & dtOtherTests.Rows(j)("HPC_DIAGNOSIS") & "</article></div>")
                            sbFields.Append("<div class='ReportHeader'>Gross Description:</div><br />")
                            sbFields.Append("<div><article>" & dtOtherTests.Rows(j)("HPC_MACROSCOPIC") & "</article></div>")
                            sbFields.Append("<div class='ReportHeader'>Microscopic Description:</div><br />")
                            sbFields.Append("<div ><article>" & dtOtherTests.Rows(j)("HPC_MICROSCOPIC") & "</article></div>")
                            sbFields.Append("<div class='ReportHeader'>Diagnosis:</div><br />")
                            sbFields.Append("<div><article>" & dtOtherTests.Rows(j)("HPC_DIAGNOSIS") & "</article></div>")
                            sbFields.Append("<div class='ReportHeader'>Comment:</div><br />")
                            sbFields.Append("<div ><article>" & dtOtherTests.Rows(j)("HDC_COMMENT") & "</article></div>")
                        Next


                        fields = fields + sbFields.ToString

                    ' M and C use the microbiology lookup keyed by BMC_SLNO and BMC_CNT. The
                    ' header fields and organisms come only from the first returned row; each
                    ' returned row then adds one antibiotic line.
                    Case "M", "C"
                        fields = fields + NIXString(ColspanVariant, "")
                        ' BMC_CNT is passed as text; the last two arguments are fixed empty
                        ' strings.
                        dtMicrobiologyTests = objLabResultBLL.GetMicrobiology(rows(i)("BMC_SLNO"), rows(i)("BMC_CNT").ToString, "", "")

                        sbFields.Clear()
                        sbFields.Append("")
                        If dtMicrobiologyTests.Rows.Count > 0 Then
                            sbFields.Append(Categorize(sqlPgCode, sqlOldPGGroup, rows(i)("PGC_DESC"), rows(i)("BMD_DATE"), rows(i)("PDC_PRINT")))
                            sbFields.Append("<div class='ReportHeader'>Investigation:</div>" & dtMicrobiologyTests.Rows(0)("MIC_DESC") & "<br />")
                            sbFields.Append("<div class='ReportHeader'>Specimen:</div>" & dtMicrobiologyTests.Rows(0)("SMC_DESC") & "<br />")

                            If Not IsDBNull(dtMicrobiologyTests.Rows(0)("MRC_SMEAR")) Then
                                sbFields.Append("<div class='ReportHeader'>Smear/Deposit:</div>" & dtMicrobiologyTests.Rows(0)("MRC_SMEAR") & "<br />")
                            End If
                            sbFields.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")
                            sbFields.Append("<tr><td class='TableHead'>Organism Isolated: </td><td class='TableHead'>Growth/colony/ml:</td></tr>")

                            ' An organism line is written when either its organism or its growth
                            ' value is present. Up to four numbered lines can appear, and fully
                            ' empty slots are dropped.
                            If Not IsDBNull(dtMicrobiologyTests.Rows(0)("ORC_DESC1")) Or Not IsDBNull(dtMicrobiologyTests.Rows(0)("GRC_DESC1")) Then
                                sbFields.Append("<tr><td class='TableData'>1." & dtMicrobiologyTests.Rows(0)("ORC_DESC1") & " </td><td class='TableData'>1." & dtMicrobiologyTests.Rows(0)("GRC_DESC1") & "</td></tr>")
                            End If
                            If Not IsDBNull(dtMicrobiologyTests.Rows(0)("ORC_DESC2")) Or Not IsDBNull(dtMicrobiologyTests.Rows(0)("GRC_DESC2")) Then
                                sbFields.Append("<tr><td class='TableData'>2." & dtMicrobiologyTests.Rows(0)("ORC_DESC2") & " </td><td class='TableData'>2." & dtMicrobiologyTests.Rows(0)("GRC_DESC2") & "</td></tr>")
                            End If
                            If Not IsDBNull(dtMicrobiologyTests.Rows(0)("ORC_DESC3")) Or Not IsDBNull(dtMicrobiologyTests.Rows(0)("GRC_DESC3")) Then
                                sbFields.Append("<tr><td class='TableData'>3." & dtMicrobiologyTests.Rows(0)("ORC_DESC3") & " </td><td class='TableData'>3." & dtMicrobiologyTests.Rows(0)("GRC_DESC3") & "</td></tr>")
                            End If
                            If Not IsDBNull(dtMicrobiologyTests.Rows(0)("ORC_DESC4")) Or Not IsDBNull(dtMicrobiologyTests.Rows(0)("GRC_DESC4")) Then
                                sbFields.Append("<tr><td class='TableData'>4." & dtMicrobiologyTests.Rows(0)("ORC_DESC4") & " </td><td class='TableData'>4." & dtMicrobiologyTests.Rows(0)("GRC_DESC4") & "</td></tr>")
                            End If
                            sbFields.Append("</tbody></table>")
                            sbFields.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>ANTIBIOTIC SENSITIVITY</b></h4>")
                            sbFields.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")
                            ' Four sensitivity columns sit under one Sensitivity heading that
                            ' spans four cells, matching MRC_SEN1 to MRC_SEN4 in each antibiotic
                            ' row.
                            sbFields.Append("<tr><td class='TableHead' width='40%'>Antibiotics </td><td class='TableHead' colspan='4' width='40%' align='center'>Sensitivity</td><td class='TableHead' width='20%'>Min. Zone</td></tr>")

                        End If
                        ' With no rows, this loop never runs, and the table close and legend below
                        ' are guarded by the same count. An empty lookup therefore adds nothing
                        ' beyond the NIXString output.
                        For j = 0 To dtMicrobiologyTests.Rows.Count - 1

                            sbFields.Append("<tr><td class='TableData'>" & dtMicrobiologyTests.Rows(j)("ANC_DESC") & " </td><td class='TableData'>" & dtMicrobiologyTests.Rows(j)("MRC_SEN1") & "</td>")
                            sbFields.Append("<td class='TableData'>" & dtMicrobiologyTests.Rows(j)("MRC_SEN2") & "</td><td class='TableData'>" & dtMicrobiologyTests.Rows(j)("MRC_SEN3") & "</td>")
                            sbFields.Append("<td class='TableData'>" & dtMicrobiologyTests.Rows(j)("MRC_SEN4") & "</td><td class='TableData'>" & dtMicrobiologyTests.Rows(j)("ANC_MINIMUM") & "</td></tr>")
                        Next

                        If dtMicrobiologyTests.Rows.Count > 0 Then
                            sbFields.Append("</tbody></table>")
                            sbFields.Append("<span style='color:red'>*</span><span> S - Sensitive R - Resistant I - Intermediate MS - Moderately sensitive</span><br />")
                        End If
                        fields = fields + sbFields.ToString
                    ' G takes the collection date and time from the first returned row. It then
                    ' lists one line per row, with blood and urine values side by side.
                    Case "G"
                        fields = fields + NIXString(ColspanVariant, "")
                        dtGlucoseTests = objLabResultBLL.GetGlucoseToleranceTest(rows(i)("BMC_SLNO"), "")
                        sbFields.Clear()
                        sbFields.Append("")
                        If dtGlucoseTests.Rows.Count > 0 Then
                            sbFields.Append(Categorize(sqlPgCode, sqlOldPGGroup, rows(i)("PGC_DESC"), rows(i)("BMD_DATE"), rows(i)("PDC_PRINT")))
                            LabDate = dtGlucoseTests.Rows(0)("BMD_COLL")
                            ' Only the time part is shown here, in 12-hour invariant form; the
                            ' date part comes from GetDateString using dd/MM/yyyy.
                            sqlDateTime = LabDate.ToString("hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)
                            sbFields.Append("<div class='ReportHeader'>Sample Date:</div>" & _
                                              clsFunctions.GetDateString(dtGlucoseTests.Rows(0)("BMD_COLL"), "dd/MM/yyyy") & "<br />")
                            sbFields.Append("<div class='ReportHeader'>Time:</div>" & sqlDateTime + "<br />")
                            sbFields.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>GTT Report</b></h4>")
                            sbFields.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")
                            ' The first header row groups the columns: two for the blood result
                            ' and unit, one for the normal value, and two for the urine result and
                            ' unit. These match the five data cells written for each row below.
                            sbFields.Append("<tr><td class='' width='30%'> </td>")
                            sbFields.Append("<td class='' colspan='2' width='10%' align='center'>Blood Glouse</td>")
                            sbFields.Append("<td class=''  width='10%' align='center'></td>")
                            sbFields.Append("<td class='' colspan='2' width='10%' align='center'>Urine Glouse</td></tr>")
                            sbFields.Append("<tr><td class='TableHead' > Test</td>")
                            sbFields.Append("<td class='TableHead'  align='right'>Result</td>")
                            sbFields.Append("<td class='TableHead'  align='left'>Unit</td>")
                            sbFields.Append("<td class='TableHead'  align='center'>Normal</td>")
                            sbFields.Append("<td class='TableHead' align='right'>Result</td></td>")
                            sbFields.Append("<td class='TableHead' align='left'>Unit</td></tr>")
                        End If

                        For j = 0 To dtGlucoseTests.Rows.Count - 1

                            sbFields.Append("<tr><td class='TableData'>" & dtGlucoseTests.Rows(j)("gtc_desc") & " </td>")
                            sbFields.Append("<td class='TableData' align='right'>" & dtGlucoseTests.Rows(j)("GTC_FAST") & "</td><td class='TableData' align='left'>" & dtGlucoseTests.Rows(j)("GTC_UNIT") & "</td>")
                            sbFields.Append("<td class='TableData' align='center'>" & dtGlucoseTests.Rows(j)("GTC_NORMAL") & "</td><td class='TableData' align='right'>" & dtGlucoseTests.Rows(j)("GTC_URINE") & "</td>")
                            sbFields.Append("<td class='TableData' align='left'>" & dtGlucoseTests.Rows(j)("gtc_urunit") & "</td></tr>")
                        Next
                        sbFields.Append("</tbody></table>")
                        fields = fields + sbFields.ToString
                    ' D lists differential counts, one table row per returned row, with ten fixed
                    ' columns in the same order as the header.
                    Case "D"
                        fields = fields + NIXString(ColspanVariant, "")
                        dtDiffTests = objLabResultBLL.GetDifferentialCountResult(rows(i)("BMC_SLNO"), "")
                        sbFields.Clear()
                        sbFields.Append("")
                        If dtDiffTests.Rows.Count > 0 Then
                            sbFields.Append(Categorize(sqlPgCode, sqlOldPGGroup, rows(i)("PGC_DESC"), rows(i)("BMD_DATE"), rows(i)("PDC_PRINT")))
                            sbFields.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")
                            sbFields.Append("<tr><td class='TableHead' width='10%'  align='right'>Neutro</td>")
                            sbFields.Append("<td class='TableHead'  width='10%' align='right'>Lymph</td>")
                            sbFields.Append("<td class='TableHead'  width='10%' align='right'>Eosin</td>")
                            sbFields.Append("<td class='TableHead'  width='10%' align='right'>Mono</td>")
                            sbFields.Append("<td class='TableHead'  width='10%' align='right'>Baso</td>")
                            sbFields.Append("<td class='TableHead'  width='10%' align='right'>Blast</td>")
                            sbFields.Append("<td class='TableHead'  width='10%' align='right'>P.Myelo</td>")
                            sbFields.Append("<td class='TableHead'  width='10%' align='right'>Myelo</td>")
                            sbFields.Append("<td class='TableHead'  width='10%' align='right'>Mmyelo</td>")
                            sbFields.Append("<td class='TableHead'  width='10%' align='right'>Others</td></tr>")
                        End If
                        For j = 0 To dtDiffTests.Rows.Count - 1

                            sbFields.Append("<tr><td class='TableData' align='right'>" & dtDiffTests.Rows(j)("dcc_neutro") & " </td>")
                            sbFields.Append("<td class='TableData' align='right'>" & dtDiffTests.Rows(j)("dcc_lymph") & "</td>")
                            sbFields.Append("<td class='TableData' align='right'>" & dtDiffTests.Rows(j)("dcc_eosin") & "</td>")
                            sbFields.Append("<td class='TableData' align='right'>" & dtDiffTests.Rows(j)("dcc_mono") & "</td>")
                            sbFields.Append("<td class='TableData' align='right'>" & dtDiffTests.Rows(j)("dcc_baso") & "</td>")
                            sbFields.Append("<td class='TableData' align='right'>" & dtDiffTests.Rows(j)("dcc_blast") & "</td>")
                            sbFields.Append("<td class='TableData' align='right'>" & dtDiffTests.Rows(j)("dcc_pmyelo") & "</td>")
                            sbFields.Append("<td class='TableData' align='right'>" & dtDiffTests.Rows(j)("dcc_myelo") & "</td>")
                            sbFields.Append("<td class='TableData' align='right'>" & dtDiffTests.Rows(j)("dcc_mmyelo") & "</td>")
                            sbFields.Append("<td class='TableData' align='right'>" & dtDiffTests.Rows(j)("dcc_others") & "</td></tr>")
                        Next

                        sbFields.Append("</tbody></table>")
                        fields = fields + sbFields.ToString
                    ' P uses the microbiology lookup without BMC_CNT. It prints the antibiotics
                    ' taken, with dose and duration, for each returned row. The opinion after the
                    ' table comes from the first row.
                    Case "P"
                        fields = fields + NIXString(ColspanVariant, "")
                        dtMicrobiologyTests = objLabResultBLL.GetMicrobiology(rows(i)("BMC_SLNO"), "", "", "")
                        sbFields.Clear()
                        sbFields.Append("")
                        If dtMicrobiologyTests.Rows.Count > 0 Then
                            sbFields.Append(Categorize(sqlPgCode, sqlOldPGGroup, rows(i)("PGC_DESC"), rows(i)("BMD_DATE"), rows(i)("PDC_PRINT")))
                            sbFields.Append("<div class='ReportHeader'>Investigation:</div>" & dtMicrobiologyTests.Rows(0)("MIC_DESC") & "<br />")
                            sbFields.Append("<div class='ReportHeader'>Specimen:</div>" & dtMicrobiologyTests.Rows(0)("SMC_DESC") & "<br />")
                            sbFields.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>ANTIBIOTIC SENSITIVITY</b></h4>")
                            sbFields.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")
                            sbFields.Append("<tr><td class='TableHead' width='10%'>Antibiotics Taken </td><td class='TableHead' width='40%'>Antibiotics </td><td class='TableHead'  width='20%' align='right'>Doze</td><td class='TableHead' align='right' width='20%'>Duration</td></tr>")
                        End If

                        For j = 0 To dtMicrobiologyTests.Rows.Count - 1

                            sbFields.Append("<tr><td class='TableData'>" & dtMicrobiologyTests.Rows(j)("MRC_ANTITAKEN") & " </td><td class='TableData'>" & dtMicrobiologyTests.Rows(j)("ANC_DESC") & "</td>")
                            sbFields.Append("<td class='TableData' align='right'>" & dtMicrobiologyTests.Rows(j)("DOZE") & "</td><td class='TableData'align='right' >" & dtMicrobiologyTests.Rows(j)("DURATION") & "</td></tr>")
                        Next
                        If dtMicrobiologyTests.Rows.Count > 0 Then
                            sbFields.Append("</tbody></table>")
                            sbFields.Append("<span style='color:red'>*</span><span> S - Sensitive R - Resistant I - Intermediate MS - Moderately sensitive</span><br />")
                            sbFields.Append("<div class='ReportHeader'>Opinion:</div>" & dtMicrobiologyTests.Rows(0)("MRC_OPINION") & "<br/>")
                        End If
                        fields = fields + sbFields.ToString
                    ' L also uses the lookup without BMC_CNT. Unlike M and C, it writes all four
                    ' organism lines even when their values are null. The last column of each
                    ' antibiotic row shows that row's MRC_OPINION.
                    Case "L"
                        fields = fields + NIXString(ColspanVariant, "")
                        dtMicrobiologyTests = objLabResultBLL.GetMicrobiology(rows(i)("BMC_SLNO"), "", "", "")
                        sbFields.Clear()
                        sbFields.Append("")
                        If dtMicrobiologyTests.Rows.Count > 0 Then
                            sbFields.Append(Categorize(sqlPgCode, sqlOldPGGroup, rows(i)("PGC_DESC"), rows(i)("BMD_DATE"), rows(i)("PDC_PRINT")))
                            sbFields.Append("<div class='ReportHeader'>Investigation:</div>" & dtMicrobiologyTests.Rows(0)("MIC_DESC") & "<br />")
                            sbFields.Append("<div class='ReportHeader'>Specimen:</div>" & dtMicrobiologyTests.Rows(0)("SMC_DESC") & "<br />")
                            sbFields.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")
                            sbFields.Append("<tr><td class='TableHead'>Organism Isolated: </td><td class='TableHead'>Growth/colony/ml:</td></tr>")
                            sbFields.Append("<tr><td class='TableData'>1." & dtMicrobiologyTests.Rows(0)("ORC_DESC1") & " </td><td class='TableData'>1." & dtMicrobiologyTests.Rows(0)("GRC_DESC1") & "</td></tr>")
                            sbFields.Append("<tr><td class='TableData'>2." & dtMicrobiologyTests.Rows(0)("ORC_DESC2") & " </td><td class='TableData'>2." & dtMicrobiologyTests.Rows(0)("GRC_DESC2") & "</td></tr>")
                            sbFields.Append("<tr><td class='TableData'>3." & dtMicrobiologyTests.Rows(0)("ORC_DESC3") & " </td><td class='TableData'>3." & dtMicrobiologyTests.Rows(0)("GRC_DESC3") & "</td></tr>")
                            sbFields.Append("<tr><td class='TableData'>4." & dtMicrobiologyTests.Rows(0)("ORC_DESC4") & " </td><td class='TableData'>4." & dtMicrobiologyTests.Rows(0)("GRC_DESC4") & "</td></tr>")
                            sbFields.Append("</tbody></table>")
                            sbFields.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>ANTIBIOTIC SENSITIVITY</b></h4>")
                            sbFields.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")
                            sbFields.Append("<tr><td class='TableHead' width='40%'>Antibiotics </td><td class='TableHead' colspan='4' width='40%' align='center'>Sensitivity</td><td class='TableHead' width='20%'>Comments</td></tr>")

                        End If

                        For j = 0 To dtMicrobiologyTests.Rows.Count - 1

                            sbFields.Append("<tr><td class='TableData'>" & dtMicrobiologyTests.Rows(j)("ANC_DESC") & " </td><td class='TableData'>" & dtMicrobiologyTests.Rows(j)("MRC_SEN1") & "</td>")
                            sbFields.Append("<td class='TableData'>" & dtMicrobiologyTests.Rows(j)("MRC_SEN2") & "</td><td class='TableData'>" & dtMicrobiologyTests.Rows(j)("MRC_SEN3") & "</td>")
                            sbFields.Append("<td class='TableData'>" & dtMicrobiologyTests.Rows(j)("MRC_SEN4") & "</td><td class='TableData'>" & dtMicrobiologyTests.Rows(j)("MRC_OPINION") & "</td></tr>")
                        Next
                        If dtMicrobiologyTests.Rows.Count > 0 Then
                            sbFields.Append("</tbody></table>")
                            sbFields.Append("<span style='color:red'>*</span><span> S - Sensitive R - Resistant I - Intermediate MS - Moderately sensitive</span><br />")
                        End If
                        fields = fields + sbFields.ToString
                    ' F prints the first row's FREEFORMRESULT, reading DBNull as "". Blank text is
                    ' skipped; otherwise the text passes through ConvertRtfToText and then NL2BR
                    ' before it is appended.
                    Case "F"
                        fields = fields + NIXString(ColspanVariant, "")
                        Dim strFreeformResult As String = String.Empty
                        dtFreefotmTests = objLabResultBLL.GetFreeFormResult(rows(i)("BMC_SLNO"))

                        sbFields.Clear()
                        sbFields.Append("")
                        If dtFreefotmTests.Rows.Count > 0 Then
                            sbFields.Append(Categorize(sqlPgCode, sqlOldPGGroup, rows(i)("PGC_DESC"), rows(i)("BMD_DATE"), rows(i)("PDC_PRINT")))
                            ' Only the first returned row is read, even if the lookup returns
                            ' more.
                            strFreeformResult = IIf(IsDBNull(dtFreefotmTests.Rows(0)("FREEFORMRESULT")), "", dtFreefotmTests.Rows(0)("FREEFORMRESULT"))

                            If strFreeformResult.Trim <> "" Then
                                strFreeformResult = ConvertRtfToText(strFreeformResult, True, True)
                                strFreeformResult = NL2BR(strFreeformResult)
                                sbFields.Append(strFreeformResult)
                            End If

                        End If


                        fields = fields + sbFields.ToString
                    ' R can return several parts for one result, keyed by sample, count, test code
                    ' and sub-code. Each part is appended in order after a single Categorize
                    ' heading.
                    Case "R"
                        fields = fields + NIXString(ColspanVariant, "")
                        Dim strFormResult As String = String.Empty
                        Dim strResultFile As String
                        dtFormTests = objLabResultBLL.GetFormatedFormResult(rows(i)("BMC_SLNO"), rows(i)("BMC_CNT").ToString, rows(i)("pd_code").ToString, rows(i)("tsc_pdcodesub").ToString)
                        sbFields.Clear()
                        sbFields.Append("")
                        If dtFormTests.Rows.Count > 0 Then
                            sbFields.Append(Categorize(sqlPgCode, sqlOldPGGroup, rows(i)("PGC_DESC"), rows(i)("BMD_DATE"), rows(i)("PDC_PRINT")))
                            For j = 0 To dtFormTests.Rows.Count - 1

                                ' When tsc_resultinfile is Y, the content is read from
                                ' tsc_resultfilePATH joined to tsc_resultfilename with a
                                ' backslash. A missing file yields "". A null filename leaves
                                ' strFormResult at "", so that part is empty.
                                If dtFormTests.Rows(j)("tsc_resultinfile") = "Y" Then
                                    If Not IsDBNull(dtFormTests.Rows(j)("tsc_resultfilename")) Then
                                        strResultFile = dtFormTests.Rows(j)("tsc_resultfilePATH") & "\" & dtFormTests.Rows(j)("tsc_resultfilename")
                                        If File.Exists(strResultFile) Then
                                            strFormResult = File.ReadAllText(strResultFile)
                                        Else
                                            strFormResult = ""
                                        End If
                                        ' InHtmlData decides the conversion for both sources: Y
                                        ' goes through GetLabResultHtml, and anything else goes
                                        ' through ConvertRtfToText. Blank content is passed
                                        ' through unchanged.
                                        If dtFormTests.Rows(j)("InHtmlData") = "Y" Then

                                            If strFormResult.Trim <> "" Then
                                                strFormResult = GetLabResultHtml(strFormResult, True)
                                            End If
                                        Else
                                            If strFormResult.Trim <> "" Then
                                                strFormResult = ConvertRtfToText(strFormResult, True, True)
                                            End If
                                        End If
                                    End If

                                Else

                                    ' Otherwise the content comes from the Scandata column, with
                                    ' DBNull read as "".
                                    strFormResult = IIf(IsDBNull(dtFormTests.Rows(j)("Scandata")), "", dtFormTests.Rows(j)("Scandata"))
                                    If dtFormTests.Rows(j)("InHtmlData") = "Y" Then

                                        If strFormResult.Trim <> "" Then
                                            strFormResult = GetLabResultHtml(strFormResult, True)
                                        End If
                                    Else
                                        If strFormResult.Trim <> "" Then
                                            strFormResult = ConvertRtfToText(strFormResult, True, True)
                                        End If
                                    End If
                                End If

                                sbFields.Append(strFormResult)
                                ' Resetting after each append stops a file-backed part with a null
                                ' filename from repeating the previous part's content.
                                strFormResult = ""
                            Next

                            sbFields.Append(strFormResult)
                        End If


                        fields = fields + sbFields.ToString
                    ' S builds one stool table from the first returned row, with seven fixed
                    ' columns and their matching values.
                    Case "S"
                        fields = fields + NIXString(ColspanVariant, "")
                        Dim sqlHTML_SCAN_RESULT As String = String.Empty

                        dtFormTests = objLabResultBLL.GetStoolTestResult(rows(i)("BMC_SLNO"), "")
                        sbFields.Clear()
                        sbFields.Append("")
                        If dtFormTests.Rows.Count > 0 Then
                            sbFields.Append(Categorize(sqlPgCode, sqlOldPGGroup, rows(i)("PGC_DESC"), rows(i)("BMD_DATE"), rows(i)("PDC_PRINT")))


                            ' The table is built in a separate string and appended to sbFields
                            ' only once it is complete.
                            sqlHTML_SCAN_RESULT += " <table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"
                            sqlHTML_SCAN_RESULT += "   <tr>"
                            sqlHTML_SCAN_RESULT += "   <td width='14%' class='TableHead'>PusCells</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='14%' class='TableHead'>RBC</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='14%' class='TableHead'>OVA</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='14%' class='TableHead'>Cyst</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='14%' class='TableHead'>Truphozoite</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='14%' class='TableHead'>Others</td>"
                            sqlHTML_SCAN_RESULT += "   <td class='TableHead'>OccultBlood</td>"
                            sqlHTML_SCAN_RESULT += "   </tr>"
                            sqlHTML_SCAN_RESULT += "   <tr>"
                            sqlHTML_SCAN_RESULT += "   <td width='14%' class='TableData'>" & dtFormTests.Rows(0)("SRC_PUS") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='14%' class='TableData'>" & dtFormTests.Rows(0)("SRC_RBC") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='14%' class='TableData'>" & dtFormTests.Rows(0)("SRC_OVA") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='14%' class='TableData'>" & dtFormTests.Rows(0)("SRC_CYST") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='14%' class='TableData'>" & dtFormTests.Rows(0)("SRC_TRUPO") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='14%' class='TableData'>" & dtFormTests.Rows(0)("SRC_OTHERS") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td class='TableData'>" & dtFormTests.Rows(0)("SRC_OCCULT") & "</td>"
                            sqlHTML_SCAN_RESULT += "   </tr></tbody>"
                            sqlHTML_SCAN_RESULT += "</Table>"
                            sbFields.Append(sqlHTML_SCAN_RESULT)

                        End If


                        fields = fields + sbFields.ToString
                    ' Y adds only the NIXString output and no block of its own.
                    Case "Y"
                        fields = fields + NIXString(ColspanVariant, "")
                    ' E renders from the first returned row. Physical fields come first as
                    ' labelled lines, followed by three tables: motility at the first and second
                    ' hour, morphology, and general microscopy.
                    Case "E"
                        fields = fields + NIXString(ColspanVariant, "")
                        Dim sqlHTML_SCAN_RESULT As String = String.Empty

                        dtFormTests = objLabResultBLL.GetSemenAnalysis(rows(i)("BMC_SLNO"), "")
                        sbFields.Clear()
                        sbFields.Append("")
                        If dtFormTests.Rows.Count > 0 Then
                            sbFields.Append(Categorize(sqlPgCode, sqlOldPGGroup, rows(i)("PGC_DESC"), rows(i)("BMD_DATE"), rows(i)("PDC_PRINT")))

                            sbFields.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>Physical Examination</b></h4>")
                            sbFields.Append("<div class='ReportHeader'>Color:</div>" & dtFormTests.Rows(0)("COLOUR") & "<br />")
                            sbFields.Append("<div class='ReportHeader'>Volume:</div>" & dtFormTests.Rows(0)("VOLUME") & "<br />")
                            sbFields.Append("<div class='ReportHeader'>Reaction:</div>" & dtFormTests.Rows(0)("REACTION") & "<br />")
                            sbFields.Append("<div class='ReportHeader'>Odour:</div>" & dtFormTests.Rows(0)("ODOUR") & "<br />")
                            sbFields.Append("<div class='ReportHeader'>LiquifAction:</div>" & dtFormTests.Rows(0)("LIQUIFICATION") & "<br />")
                            sbFields.Append("<div class='ReportHeader'>Viscosity:</div>" & dtFormTests.Rows(0)("VISCOSITY") & "<br />")

                            sbFields.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>Microscopic Examination</b></h4>")
                            sqlHTML_SCAN_RESULT += " <table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"
                            sqlHTML_SCAN_RESULT += "   <tr>"
                            sqlHTML_SCAN_RESULT += "   <td width='20%' class='TableHead' ></td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableHead' align='right'>First Hr.</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableHead'align='right'>Secon Hr.</td>"
                            sqlHTML_SCAN_RESULT += "   </tr>"
                            sqlHTML_SCAN_RESULT += ""
                            sqlHTML_SCAN_RESULT += "   <tr>"
                            sqlHTML_SCAN_RESULT += "   <td width='20%' class='TableData'  >Actively Motile</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("ACT_MOTLE_FIRST") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("ACT_MOTLE_SECOND") & "</td>"
                            sqlHTML_SCAN_RESULT += "   </tr><tr>"
                            sqlHTML_SCAN_RESULT += "   <td width='20%' class='TableData'  >Sluggish Motile</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("SLUG_MOTLE_FIRST") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("SLUG_MOTLE_SECOND") & "</td>"
                            sqlHTML_SCAN_RESULT += "   </tr><tr>"
                            sqlHTML_SCAN_RESULT += "   <td width='20%' class='TableData'  >Non-Motile</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("NON_MOTLE_FIRST") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("NON_MOTLE_SECOND") & "</td>"
                            sqlHTML_SCAN_RESULT += "   </tr></tbody>"
                            sqlHTML_SCAN_RESULT += "</table>"

                            sbFields.Append(sqlHTML_SCAN_RESULT)
                            ' sqlHTML_SCAN_RESULT is cleared between tables, so each Append adds
                            ' only the table just built.
                            sqlHTML_SCAN_RESULT = ""
                            sbFields.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>Sperm Morphology</b></h4>")

                            sqlHTML_SCAN_RESULT += " <table class='TableData  TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"
                            sqlHTML_SCAN_RESULT += "   <tr>"
                            sqlHTML_SCAN_RESULT += "   <td width='20%' class='TableHead' >Sperm Morphology</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='50%' class='TableHead' colspan='2' align='right'>Referencial Range</td>"
                            sqlHTML_SCAN_RESULT += "   </tr>"
                            sqlHTML_SCAN_RESULT += ""
                            ' In the morphology table, Normal Forms, Oval, Round, Abnormal Forms
                            ' and Double fill the right-hand column. The remaining head, neck and
                            ' tail forms fill the middle column.
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Normal Forms</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("NORMAL_FORMS") & "</td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Oval</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("SAC_OVAL").ToString & "</td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Round</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("SAC_ROUND").ToString & "</td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Abnormal Forms</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("ABNORMAL_FORMS") & "</td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Double</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("SAC_DOUBLE").ToString & "</td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Giant Head</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("GIANT_HEAD") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Tapering</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("SAC_TAPERING").ToString & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Micro Head</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("MICRO_HEAD") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Double Head</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("DOUBLE_HEAD") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Rudimentary</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("SAC_RUDIMENTARY").ToString & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Long Neck</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("LONG_NECK") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Long & Bifid Tail</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("LONG_BIFID_TAIL") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td>"
                            sqlHTML_SCAN_RESULT += "   </tr></tbody>"
                            sqlHTML_SCAN_RESULT += "</table>"
                            sbFields.Append(sqlHTML_SCAN_RESULT)
                            sbFields.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>General Microscopic Examination</b></h4>")

                            sqlHTML_SCAN_RESULT = ""
                            sqlHTML_SCAN_RESULT += " <table class='TableData  TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"

                            sqlHTML_SCAN_RESULT += ""
                            sqlHTML_SCAN_RESULT += "   <tr>"
                            sqlHTML_SCAN_RESULT += "   <td width='20%' class='TableData'  >Pus Cells</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("PUS_CELLS") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("PUC_CELLS_UNIT") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("PUC_CELLS_NORMAL") & "</td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData' >RBCs</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("RBCS") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("RBCS_UNIT") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("RBCS_NORMAL") & "</td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Parasites</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("PARASITES") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("PARASITES_UNIT") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("PARASITES_NORMAL") & "</td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Epithelial Cells</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("EPITH_CELLS") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("EPITH_CELLS_UNIT") & "</td>"
                            ' The normal ranges for epithelial cells and both sperm counts have <
                            ' and > replaced with entities. A bound such as <5 then shows as text
                            ' instead of being read as markup.
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("EPITH_CELLS_NORMAL").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Immature Cells</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("IMMATURE_CELLS") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Approx. Sperm Count</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("APPROX_SPERM") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("APRX_SPERM_UNIT") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("APRX_SPERM_NORMAL").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData'  >Absolute Sperm Count</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("ABS_SPERM_COUNT") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("ABS_SPERM_UNIT") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("ABS_SPERM_NORMAL").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td></tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData' >Fructose Estimation</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("FRUCT_ESTIMATION") & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("FRUCT_ESTIMATION_NORMAL") & "</td>"
                            sqlHTML_SCAN_RESULT += "   </tr>"
                            sqlHTML_SCAN_RESULT += "   <tr><td width='20%' class='TableData' >Sperm Agglutination</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("SAC_SPERMAUG").ToString & "</td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' ></td>"
                            sqlHTML_SCAN_RESULT += "   <td width='25%' class='TableData' align='right' >" & dtFormTests.Rows(0)("SAC_SPERMAUGNORMAL").ToString & "</td>"
                            sqlHTML_SCAN_RESULT += "   </tr></tbody>"
                            sqlHTML_SCAN_RESULT += "</table>"
                            sbFields.Append(sqlHTML_SCAN_RESULT)
                        End If
                        fields = fields + sbFields.ToString
                    ' U passes the filter and still updates sqlOldPGGroup below. It emits nothing,
                    ' and unlike the other non-table codes it does not call NIXString.
                    Case "U"
                End Select
                ' This runs only for rendered rows, so the next row's group-change tests compare
                ' against the last row that reached this point.
                sqlOldPGGroup = rows(i)("PG_CODE")
            Next
            ' A final NIXString call with the running I/N/X count follows the last row, closing
            ' out whatever the loop left open for it.
            fields = fields + NIXString(ColspanVariant, "")
        End If
        ' Assigning to the function name sets the return value. This point is reached only when
        ' both dates parsed or neither was given.
        LoadLabResult = fields
    End Function

End Class
