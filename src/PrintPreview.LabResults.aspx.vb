Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "LoadLabResultNew"
    ''' <summary>
    ''' Returns the report markup, or Nothing when a supplied from or to date fails to parse,
    ''' because Exit Function leaves the String result unassigned. When either date parameter is
    ''' missing, LabResult stays an empty table and the report body is skipped. The result is then
    ''' only the trailing NIXString output for Flag 0 and an empty report type. All output is built
    ''' by string concatenation on groupbycontent, while testContent serves as a reusable buffer for
    ''' the specialised report types.
    ''' </summary>
    Private Function LoadLabResultNew() As String

        ' This one business object serves every detail fetch below except the interpretation
        ' lookups, which each construct their own instance.
        Dim objCLabresult As New Cylaza.Sysatro.CAS.Domain.LabResultBLL()
        Dim objDBL As New ClassDbFunctions
        Dim LabResult As New DataTable
        ' Stays Nothing unless ViewType is G, P or D. The per-row report loop runs only when this
        ' has been assigned, so any other ViewType produces no result sections, only the trailing
        ' NIXString output.
        Dim FilteredLabResult() As DataRow = Nothing

        ' Scratch tables reassigned by the specialised report branches; each holds only the
        ' current result row's detail data and is overwritten on the next row of that type.
        Dim HplcTable As New DataTable
        Dim MicroTable As New DataTable
        Dim FreeFormTable As New DataTable
        Dim cITDTable As New DataTable
        Dim GtcTable As New DataTable
        Dim DifferentialTable As New DataTable
        Dim coagulationtable As New DataTable

        Dim objGen As New GenFunction
        ' Shared buffer for the specialised sections. Each branch clears it before filling it and
        ' copies it into groupbycontent at the end, so one row's section never carries into the
        ' next.
        Dim testContent As New System.Text.StringBuilder
        Dim Hopital As New DataTable
        Dim objHosp As New Cylaza.Sysatro.CAS.Domain.HospitalBLL()
        Dim resPath As String = ""
        Dim vpdcode As String = ""
        Dim vbmcslno As String = ""
        Dim groupbycontent As String = ""
        ' Counts I, N and X rows handled outside the Other type and is passed to every NIXString
        ' call. While it is 0, the next such row always opens a new table, even when its procedure
        ' matches the previous row.
        Dim Flag As Integer = 0
        ' Counts normal-range entries written into one cell, so that a line break goes before the
        ' second and later described entries; it is reset to 1 for each I-type row.
        Dim NormCounter As Integer = 1
        ' Set on every row from TSC_CHECKED: a small P badge for the result cell and a class and
        ' title attribute for the table row. Both are empty for rows that are not provisional.
        Dim Provisional As String = ""
        Dim ProvisionalColor As String = ""
        'comparison variables
        Dim vPrevColl As String = ""
        ' Together with vPrevColl, this holds the report type of the last row that reached the
        ' rendering switch. In the Other type, a change away from I, N or X within the same group
        ' forces a new heading.
        Dim vPrevRepType As String = ""
        'variable to compare
        Dim vCurColl As String = ""
        Dim SMC As String = ""
        ' Holds the procedure code of the previous rendered row. Comparing it with vItemnameLink
        ' decides when a new test heading or a new result table starts.
        Dim vInvestigation As String = ""
        Dim vItemnameLink As String = ""
        Dim vTestitemCode As String = ""
        ' Latches True once any provisional row is seen and is never reset, so a single
        ' provisional row anywhere in the range adds the legend at the end.
        Dim ShowLegend As Boolean = False
        ' Carries over from row to row. It is recomputed only when a group heading is considered
        ' and is forced True whenever a tabular row is actually written, so rows in the middle of
        ' a group inherit the last decision.
        Dim ShowRestrict As Boolean = False
        Dim vservername As String = ""
        'Settings
        Dim objSettBLL As New Cylaza.Sysatro.CAS.Domain.SettingsBLL
        ' A newly constructed settings object. Only its EnableTextSelection property is read, and
        ' only to choose the CSS class of each tabular result wrapper.
        Dim DoctorSettings As New Cylaza.Sysatro.CAS.Core.DoctorSettingsDto()
        Dim dInterPretation As New DataTable
        Dim dtblSmearUrine As New DataTable
        Dim tblBCP As New DataTable

        'Sub heading details
        If Request("Fdate") <> "" And Request("Tdate") <> "" Then

            Dim vdtaFrom As Date
            Dim vdtaTo As Date
            ' Both dates must be in day/month/year form. A parse failure of either one ends the
            ' function at once with no markup.
            If objDBL.ConvertToDate(Request("Fdate"), vdtaFrom, "dd/MM/yyyy") = False Then Exit Function
            If objDBL.ConvertToDate(Request("Tdate"), vdtaTo, "dd/MM/yyyy") = False Then Exit Function

            ' Fetches every result row for the patient number and date range, passing the doctor
            ' code from the request. The remaining arguments are fixed blanks, zeros and an N
            ' flag.
            LabResult = objCLabresult.GetLabResults(Request("PT_NO"), vdtaFrom, vdtaTo, "", "", "", "", Request("DoCode"), "N", 0, "", 0, "")
            ' An optional selection restricts the rows to procedures and sample numbers posted as
            ' comma-separated lists.
            If Request("pdcode") <> "" Then
                ' Turns a list such as A,B into A','B, so that wrapping it in (' and ') produces
                ' the filter list ('A','B').
                vpdcode = Request("pdcode").Replace(",", "','")
                vbmcslno = Request("Bmcslno").Replace(",", "','")
                ' The two lists are matched independently. A row is kept when its pd_code is
                ' anywhere in the first list and its bmc_slno is anywhere in the second, not only
                ' for the pairs that were posted together.
                Dim SelectedRows() As DataRow = LabResult.Select("pd_code in ('" & vpdcode & "') and bmc_slno in ('" & vbmcslno & "')", "")
                ' CopyToDataTable throws on an empty row set, so the no-match case falls back to
                ' Clone. Clone keeps the column schema with zero rows, and the count check below
                ' then skips the report.
                If SelectedRows.Length > 0 Then
                    LabResult = SelectedRows.CopyToDataTable
                Else
                    LabResult = LabResult.Clone()
                End If
            End If
            'sort data based on select radio buuton value
            If Request("ViewType") = "G" Then
                ' Group view sorts by group order and description, then procedure order and code,
                ' then TGN_NO and description. This keeps every group's rows contiguous, which the
                ' heading logic below relies on, since it compares each row only with its
                ' predecessor.
                FilteredLabResult = LabResult.Select("", "PGN_ORDER, PGC_DESC, PDN_ORDER, PD_CODE, TGN_NO, PDC_DESC", DataViewRowState.CurrentRows)
            ElseIf Request("ViewType") = "P" Then
                ' Procedure view adds PG_CODE before procedure order. The grouping key below is
                ' PD_CODE, so a procedure's heading appears once only while its rows stay adjacent
                ' in this order.
                FilteredLabResult = LabResult.Select("", "PGN_ORDER, PGC_DESC,PG_CODE,PDN_ORDER,PD_CODE,TGN_NO,PDC_DESC", DataViewRowState.CurrentRows)
            ElseIf Request("ViewType") = "D" Then
                ' Date view: Order 1 sorts by group and procedure only, and any other value puts
                ' the newest collection first. With Order 1, rows from different dates can
                ' interleave, and a date heading is then written each time the date differs from
                ' the previous row's date.
                If Request("Order") = "1" Then
                    FilteredLabResult = LabResult.Select("", "PGN_ORDER ASC,PGC_DESC ASC,PDN_ORDER ASC,PD_CODE ASC, TGN_NO ASC ", DataViewRowState.CurrentRows)
                Else
                    FilteredLabResult = LabResult.Select("", "BMD_COLL Desc,PGN_ORDER,PGC_DESC,PDN_ORDER,PD_CODE,TGN_NO ", DataViewRowState.CurrentRows)
                End If
            End If
        End If

        ' The report loop below needs at least one row. With no rows, only the trailing NIXString
        ' call and the legend check run.
        If LabResult.Rows.Count > 0 Then
            Dim tb As String = ""
            tb += "<div class='SubText' style='background-color: rgb(133, 152, 161);'>Select Procedure for Print</div><input type='checkbox' checked=checked id='chkSelectAll' style='margin-left: 100px;top: -9px;'/><label for='chkSelectAll' style='padding: 5px;' >Select All</label>"
            tb += "<div id='PDCTable' class='InnTable' style='height: 230px;overflow: auto;box-shadow: 1px 1px 4px 0px rgb(107, 102, 102);'>"
            tb += "<table id='tblprint' class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>"
            tb += "<tr>"
            tb += "<td class='TableHead'>Select</td>"
            tb += "<td class='TableHead'>Sl#</td>"
            tb += "<td class='TableHead'>Collected Date</td>"
            tb += "<td class='TableHead'>Procedure</td>"

            tb += "</tr>"

            Dim x As Integer = 1
            For Each dr2 As DataRow In LabResult.Select("", "BMD_COLL Desc,PGN_ORDER,PDN_ORDER,PDC_REPTYPE ", DataViewRowState.CurrentRows)
                If Request("Type") = "Other" Then
                    If dr2("PDC_REPTYPE") <> "I" And dr2("PDC_REPTYPE") <> "N" And dr2("PDC_REPTYPE") <> "X" Then
                        tb += "<tr>"
                        tb += "<td style='width:1%' data-pdcode=" & dr2("pd_code") & " data-Bmcslno=" & dr2("bmc_slno") & "><input type='checkbox' checked=checked id='chk" & dr2("pdc_desc") & "' /></td>"
                        tb += "<td style='width:1%'>" & x & "</td>"
                        tb += "<td style='width:30%'>" & objGen.GetDateString(dr2("bmd_COLL"), "dd/MM/yyyy hh:mm tt") & "</td>"
                        tb += "<td>" & dr2("pdc_desc") & "</td>"
                        tb += "</tr>"
                        x += 1
                    End If
                Else
                    tb += "<tr>"

                    tb += "<td style='width:1%' data-pdcode=" & dr2("pd_code") & " data-Bmcslno=" & dr2("bmc_slno") & "><input type='checkbox' checked=checked id='chk" & dr2("pdc_desc") & "' /></td>"
                    tb += "<td style='width:1%'>" & x & "</td>"
                    tb += "<td style='width:30%'>" & objGen.GetDateString(dr2("bmd_COLL"), "dd/MM/yyyy hh:mm tt") & "</td>"
                    tb += "<td>" & dr2("pdc_desc") & "</td>"
                    tb += "</tr>"
                    x += 1
                End If
            Next
            tb += "</table></div>"

            ' A single pass over the sorted rows. For each row it sets the provisional markers,
            ' computes the grouping key, writes a group heading when the key changes and a test
            ' heading when the procedure changes. It then renders the row by PDC_REPTYPE and
            ' records this row's key, procedure and type for the next comparison.
            If Not FilteredLabResult Is Nothing Then
                For Counter As Integer = 0 To FilteredLabResult.Length - 1
                    ' Example: a row with TSC_CHECKED P gets the P badge in its result cell and
                    ' the ProvisionalColor attributes on its table row. The next row without P
                    ' clears both, because the two variables are reassigned on every iteration.
                    If FilteredLabResult(Counter).Item("TSC_CHECKED") = "P" Then
                        Provisional = "<span class='Provisional' title='Provisional Result'>P</span>"
                        ProvisionalColor = "class='ProvisionalColor' title='Provisional Result' "
                        'include legend
                        ShowLegend = True
                    Else
                        Provisional = ""
                        ProvisionalColor = ""
                    End If

                    ' Only these nineteen report types are rendered. A row of any other type is
                    ' skipped completely, and because the bookkeeping at the end of this case is
                    ' skipped too, it leaves the previous key, procedure and report type
                    ' unchanged.
                    Select Case FilteredLabResult(Counter).Item("PDC_REPTYPE").ToString
                        Case "I", "N", "X", "H", "J", "K", "M", "C", "G", "D", "P", "L", "F", "R", "S", "Y", "E", "U", "T"
                            ' This row's procedure code. It is compared with vInvestigation to
                            ' tell whether the row continues the same procedure as the previous
                            ' rendered row.
                            vItemnameLink = FilteredLabResult(Counter).Item("PD_CODE")

                            ' The grouping key depends on the view: group code for G, procedure
                            ' code for P, and the collection date as a dd/MM/yyyy string for D.
                            ' Under D, times on the same day fall into one date group.
                            If Request("ViewType") = "G" Then
                                vCurColl = FilteredLabResult(Counter).Item("PG_CODE")
                            ElseIf Request("ViewType") = "P" Then
                                vCurColl = FilteredLabResult(Counter).Item("PD_CODE")
                            ElseIf Request("ViewType") = "D" Then
                                vCurColl = objGen.GetDateString(FilteredLabResult(Counter).Item("BMD_coll"), "dd/MM/yyyy")
                            End If
                            ' Keeps the current report type. After the loop it still holds the
                            ' last rendered row's type, which the final NIXString call receives.
                            vTestitemCode = FilteredLabResult(Counter).Item("PDC_REPTYPE").ToString

                            'logic to display data from group-wise                            

                            If vPrevColl <> vCurColl Then
                                ' A new group starts here. The NIXString output for the current
                                ' Flag and this row's report type is written before any heading.
                                groupbycontent = groupbycontent + NIXString(Flag, vTestitemCode)


                                ' Restriction rule for module WE: if the group description has
                                ' hidden type-N rows entered under another doctor code, the
                                ' heading is shown only when that group also has visible type-N
                                ' rows from another doctor. In every other case it is shown.
                                ' Example: a group whose only other-doctor N rows are hidden gives
                                ' ShowRestrict False, so neither the group heading nor the test
                                ' heading is written. And evaluates both sides, so the hidden-row
                                ' Select runs even outside WE.
                                If LabResult.Select("TSC_RESULTHIDE='Y' and do_code<>'" & Request("docode") & "' and PDC_REPTYPE='N' and PGC_DESC='" & FilteredLabResult(Counter).Item("PGC_DESC").ToString & "'", "", DataViewRowState.CurrentRows).Length > 0 And Request("Module") = "WE" Then
                                    Dim rowFresult As DataRow() = LabResult.Select("TSC_RESULTHIDE='N' and do_code<>'" & Request("docode") & "' and PDC_REPTYPE='N' and PGC_DESC='" & FilteredLabResult(Counter).Item("PGC_DESC").ToString & "'", "", DataViewRowState.CurrentRows)
                                    If rowFresult.Length > 0 Then
                                        ShowRestrict = True
                                    Else
                                        ShowRestrict = False
                                    End If
                                Else
                                    ShowRestrict = True
                                End If
                                ' An unrestricted group gets a heading, except in the Other type
                                ' for I, N or X rows, which that type leaves out entirely.
                                If ShowRestrict = True Then
                                    If Request("Type") = "Other" And (vTestitemCode = "I" Or vTestitemCode = "N" Or vTestitemCode = "X") Then


                                    Else
                                        ' The G and P views both title the section with the group
                                        ' description; only the D view titles it with the
                                        ' collection date.
                                        If Request("ViewType") = "G" Then
                                            'group wise
                                            groupbycontent = groupbycontent + "<div id='DivGroup' class='SubText' >" & FilteredLabResult(Counter).Item("PGC_DESC").ToString & "</div><br/>"
                                        ElseIf Request("ViewType") = "P" Then
                                            groupbycontent = groupbycontent + "<div  id='DivGroup' class='SubText' >" & FilteredLabResult(Counter).Item("PGC_DESC").ToString & "</div><br/>"
                                        ElseIf Request("ViewType") = "D" Then
                                            'date wise
                                            groupbycontent = groupbycontent + "<div  id='DivGroup' class='SubText'>" & objGen.GetDateString(FilteredLabResult(Counter).Item("BMD_COLL"), "dd/MM/yyyy") & "</div><br/>"
                                        End If

                                    End If

                                End If
                            ElseIf vPrevColl = vCurColl Then
                                If (Request("Type") = "Other") _
                                    AndAlso ((vPrevRepType = "I" Or vPrevRepType = "N" Or vPrevRepType = "X") And vTestitemCode <> vPrevRepType) Then
                                    ' This path passes an empty report type to NIXString, whereas
                                    ' the group-change path above passes the current type.
                                    groupbycontent = groupbycontent + NIXString(Flag, "")


                                    ' The same restriction rule as at a group change, applied to
                                    ' this row's group description.
                                    If LabResult.Select("TSC_RESULTHIDE='Y' and do_code<>'" & Request("docode") & "' and PDC_REPTYPE='N' and PGC_DESC='" & FilteredLabResult(Counter).Item("PGC_DESC").ToString & "'", "", DataViewRowState.CurrentRows).Length > 0 And Request("Module") = "WE" Then
                                        Dim rowFresult As DataRow() = LabResult.Select("TSC_RESULTHIDE='N' and do_code<>'" & Request("docode") & "' and PDC_REPTYPE='N' and PGC_DESC='" & FilteredLabResult(Counter).Item("PGC_DESC").ToString & "'", "", DataViewRowState.CurrentRows)
                                        If rowFresult.Length > 0 Then
                                            ShowRestrict = True
                                        Else
                                            ShowRestrict = False
                                        End If
                                    Else
                                        ShowRestrict = True
                                    End If
                                    If ShowRestrict = True Then

                                        If Request("Type") = "Other" And (vTestitemCode = "I" Or vTestitemCode = "N" Or vTestitemCode = "X") Then

                                        Else
                                            If Request("ViewType") = "G" Then

                                                groupbycontent = groupbycontent + "<div id='DivGroup' class='SubText' >" & FilteredLabResult(Counter).Item("PGC_DESC").ToString & "</div><br/>"
                                            ElseIf Request("ViewType") = "P" Then
                                                groupbycontent = groupbycontent + "<div  id='DivGroup' class='SubText' >" & FilteredLabResult(Counter).Item("PGC_DESC").ToString & "</div><br/>"
                                            ElseIf Request("ViewType") = "D" Then
                                                'date wise
                                                groupbycontent = groupbycontent + "<div  id='DivGroup' class='SubText'>" & objGen.GetDateString(FilteredLabResult(Counter).Item("BMD_COLL"), "dd/MM/yyyy") & "</div><br/>"
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            ' A test heading needs four things: an unrestricted group, a row that
                            ' is not an Other-mode I/N/X row, a change of procedure from the
                            ' previous rendered row, and a procedure code that differs from
                            ' tsc_pdcodesub. Rows whose sub code equals their procedure code never
                            ' get a TESTGROUPDESC heading.
                            If ShowRestrict = True Then
                                'logic to display data Test name -wise
                                If Not (Request("Type") = "Other" AndAlso (FilteredLabResult(Counter).Item("PDC_REPTYPE") = "I" Or FilteredLabResult(Counter).Item("PDC_REPTYPE") = "N" Or FilteredLabResult(Counter).Item("PDC_REPTYPE") = "X")) Then
                                    If vItemnameLink <> vInvestigation Then
                                        If FilteredLabResult(Counter).Item("PD_CODE") <> FilteredLabResult(Counter).Item("tsc_pdcodesub") Then
                                            ' A NIXString call with an empty type precedes every
                                            ' test heading.
                                            groupbycontent = groupbycontent + NIXString(Flag, "")
                                            groupbycontent = groupbycontent + "<div  id='DivItem' class='Items'>" & FilteredLabResult(Counter).Item("TESTGROUPDESC").ToString & "</div>"
                                        End If
                                    End If
                                End If
                            End If

                            ' A clearing div follows every rendered row of any type, including
                            ' Other-mode I/N/X rows that render nothing else.
                            groupbycontent = groupbycontent + "<div class='Clear'></div>"

                            ' A second dispatch on the same report type chooses the body renderer.
                            ' Every non-tabular branch starts with a NIXString call using the
                            ' current Flag and an empty type.
                            Select Case FilteredLabResult(Counter).Item("PDC_REPTYPE")
                                ' Tabular results: consecutive rows of the same procedure share
                                ' one table, with one row per test. The Other type skips these
                                ' rows entirely and leaves Flag unchanged.
                                Case "I", "N", "X"
                                    'logic to loop table
                                    If Request("Type") <> "Other" Then

                                        ' A new table opens when the procedure changes or when no
                                        ' tabular row has been handled yet (Flag 0); Not applies
                                        ' to the comparison before Or. Within the same grouping
                                        ' key and past the first row, a NIXString call with the
                                        ' current type comes first. Example: two N rows of
                                        ' procedure A followed by one of procedure B in one group
                                        ' give one table for A, then a NIXString call and a new
                                        ' table for B.
                                        If Not vItemnameLink = vInvestigation Or Flag = 0 Then
                                            If vPrevColl = vCurColl And Counter > 0 Then groupbycontent = groupbycontent + NIXString(Flag, vTestitemCode)
                                            ' The text-selection setting only switches the CSS
                                            ' class of the wrapper; the table markup is the same
                                            ' either way.
                                            If DoctorSettings.EnableTextSelection Then
                                                groupbycontent = groupbycontent + "<div id='LabTable' class='InnTable selectdashBoard'>"
                                            Else
                                                groupbycontent = groupbycontent + "<div id='LabTable' class='InnTable'>"
                                            End If
                                            groupbycontent = groupbycontent + "<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>"
                                            groupbycontent = groupbycontent + "<tbody>"

                                            ' The column header row is written only when
                                            ' ShowRestrict is True. A restricted group still gets
                                            ' the table opening, but without column headings.
                                            If ShowRestrict = True Then
                                                'Changes as per jira MED-347
                                                If Request("ViewType") = "G" Then
                                                    ' Header columns line up with the data cells below.
                                                    ' G and P start with Date and Test Name, while D
                                                    ' starts with Test Name only because the date is
                                                    ' already the group heading. The same six columns
                                                    ' then follow in every view.
                                                    groupbycontent = groupbycontent + "<tr> <td class='TableHead' width='10%'>Date</td><td class='TableHead'width='20%'>Test Name</td>"
                                                ElseIf Request("ViewType") = "D" Then
                                                    groupbycontent = groupbycontent + "<tr><td class='TableHead' width='30%'>Test Name</td>"
                                                ElseIf Request("ViewType") = "P" Then
                                                    groupbycontent = groupbycontent + "<tr> <td class='TableHead' width='10%'>Date</td>"
                                                    groupbycontent = groupbycontent + "<td class='TableHead' width='20%'>Test Name</td>"
                                                End If

                                                groupbycontent = groupbycontent + "<td width='10%' class='TableHead'>Result</td><td width='10%' class='TableHead'>Normal Value</td><td width='5%' class='TableHead'>Unit</td><td width='10%' class='TableHead'>Result Verified</td><td width='15%' class='TableHead'>Remarks</td><td width='10%' class='TableHead'>Advice</td></tr>"
                                            End If
                                        End If
                                        ' In module WE, a hidden result entered under another
                                        ' doctor code writes no row at all. Every other row is
                                        ' written and sets ShowRestrict True, and that value then
                                        ' carries to later rows.
                                        If Request("Module") = "WE" And FilteredLabResult(Counter).Item("TSC_RESULTHIDE") = "Y" And FilteredLabResult(Counter).Item("DO_CODE") <> Request("docode") Then
                                        Else
                                            ShowRestrict = True

                                            ' The G view formats the collection time with
                                            ' invariant culture, so the AM or PM marker is fixed
                                            ' whatever the server culture. The P view formats the
                                            ' same pattern through GetDateString instead.
                                            If Request("ViewType") = "G" Then
                                                Dim vdate As Date = FilteredLabResult(Counter)("BMD_COLL")
                                                Dim dateStr As String = vdate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                                                groupbycontent = groupbycontent & "<tr " & ProvisionalColor & " ><td class='TableData' nowrap=''>" & dateStr & "</td><td class='TableData'>" & FilteredLabResult(Counter).Item("PDC_PRINT").ToString & "</td>"
                                            ElseIf Request("ViewType") = "D" Then
                                                groupbycontent = groupbycontent & "<tr " & ProvisionalColor & "><td class='TableData' >" & FilteredLabResult(Counter).Item("PDC_PRINT").ToString & "</td>"
                                            ElseIf Request("ViewType") = "P" Then

                                                Dim vdate As Date = FilteredLabResult(Counter)("BMD_COLL")
                                                groupbycontent = groupbycontent & "<tr " & ProvisionalColor & "><td class='TableData' >" & objGen.GetDateString(vdate, "dd/MM/yyyy hh:mm:ss tt") & "</td>"

                                                groupbycontent = groupbycontent & "<td class='TableData' nowrap=''>" & FilteredLabResult(Counter).Item("PDC_PRINT") & "</td>"
                                            End If

                                            ' A result is shown when it is not hidden or when the
                                            ' module is WE. In WE, the hidden rows that reach this
                                            ' point belong to the requesting doctor code, because
                                            ' the others were skipped above. Outside WE, a hidden
                                            ' result gets the restricted icon instead.
                                            If FilteredLabResult(Counter).Item("TSC_RESULTHIDE") = "N" Or Request("Module") = "WE" Then

                                                ' A text result in TSC_RESULT takes priority over a
                                                ' numeric result in TSN_RESULT, and the result
                                                ' symbol follows either one. DBNull.ToString returns
                                                ' an empty string, so the Trim test does not fail on
                                                ' null even though And evaluates both sides.
                                                If Not IsDBNull(FilteredLabResult(Counter).Item("TSC_RESULT")) And Not FilteredLabResult(Counter).Item("TSC_RESULT").ToString.Trim = "" Then
                                                    groupbycontent = groupbycontent & "<td  class='TableData FB'>" & Provisional & "" & FilteredLabResult(Counter).Item("TSC_RESULT") & " " & IIf(IsDBNull(FilteredLabResult(Counter).Item("tsc_resultsymbol")), "", FilteredLabResult(Counter).Item("tsc_resultsymbol")) & "</td>"
                                                ElseIf Not (IsDBNull(FilteredLabResult(Counter).Item("TSN_RESULT"))) And Not FilteredLabResult(Counter).Item("TSN_RESULT").ToString.Trim = "" Then
                                                    ' High and low colouring applies only when both
                                                    ' range bounds are numeric. Example: a result of 12
                                                    ' with a range of 4 to 10 exceeds the upper bound
                                                    ' and is wrapped in a red span, while 7 prints
                                                    ' plainly.
                                                    If IsNumeric(FilteredLabResult(Counter).Item("TSN_FROM_NORM")) And IsNumeric(FilteredLabResult(Counter).Item("TSN_TO_NORM")) Then

                                                        'scenario to display low/High values
                                                        If FilteredLabResult(Counter).Item("TSN_RESULT") < FilteredLabResult(Counter).Item("TSN_FROM_NORM") _
                                                            Or FilteredLabResult(Counter).Item("TSN_RESULT") > FilteredLabResult(Counter).Item("TSN_TO_NORM") Then
                                                            ' Val turns the stored value into a number for
                                                            ' printing, so trailing zeros disappear; for
                                                            ' example, 12.50 prints as 12.5.
                                                            groupbycontent = groupbycontent & "<td  class='TableData FB'>" & Provisional & "<span style='color:red'>" & Val(FilteredLabResult(Counter).Item("TSN_RESULT")) & "  " & IIf(IsDBNull(FilteredLabResult(Counter).Item("tsc_resultsymbol")), "", FilteredLabResult(Counter).Item("tsc_resultsymbol")) & "</span></td>"
                                                        Else
                                                            groupbycontent = groupbycontent & "<td  class='TableData FB'>" & Provisional & "" & Val(FilteredLabResult(Counter).Item("TSN_RESULT")) & "  " & IIf(IsDBNull(FilteredLabResult(Counter).Item("tsc_resultsymbol")), "", FilteredLabResult(Counter).Item("tsc_resultsymbol")) & "</td>"
                                                        End If
                                                    Else
                                                        groupbycontent = groupbycontent & "<td  class='TableData FB'>" & Provisional & "" & Val(FilteredLabResult(Counter).Item("TSN_RESULT")) & "  " & IIf(IsDBNull(FilteredLabResult(Counter).Item("tsc_resultsymbol")), "", FilteredLabResult(Counter).Item("tsc_resultsymbol")) & "</td>"
                                                    End If
                                                Else
                                                    groupbycontent = groupbycontent + "<td  class='TableData FB'></td>"
                                                End If
                                            Else
                                                ' The hidden-result icon takes the place of the
                                                ' value. The legend that explains it appears only
                                                ' when some row was also provisional, because
                                                ' ShowLegend is set only from TSC_CHECKED.
                                                groupbycontent = groupbycontent + "<td  class='TableData FB' title='Restricted Result'><img src=../img/hidden.png></td>"
                                            End If
                                            If FilteredLabResult(Counter).Item("PDC_REPTYPE") = "I" Then

                                                Dim vNormtable As DataTable
                                                ' This is one extra fetch per I-type row, made with
                                                ' the sample number and an empty second argument,
                                                ' and repeated for every such row even when they
                                                ' share a sample.
                                                vNormtable = objCLabresult.GetNormalValue(FilteredLabResult(Counter).Item("BMC_SLNO"), "")

                                                Dim Selectdr1() As DataRow
                                                groupbycontent = groupbycontent + "<td class='TableData'  >"

                                                ' Narrows the lookup to this row's count and sub
                                                ' procedure. Both values are written into the filter
                                                ' text as a bare number and a quoted string
                                                ' respectively.
                                                Selectdr1 = vNormtable.Select("BMC_CNT=" & FilteredLabResult(Counter).Item("BMC_CNT").ToString & " and TSC_PDCODESUB='" & FilteredLabResult(Counter).Item("TSC_PDCODESUB").ToString & "'", "", DataViewRowState.CurrentRows)
                                                NormCounter = 1
                                                ' Builds one cell from every matching I-type range
                                                ' entry. Example: entries Male 13 to 17 and Female
                                                ' 12 to 15 produce Male 13 - 17 <br/> Female 12 -
                                                ' 15. NormCounter adds the break only before the
                                                ' second and later described entries.
                                                For Counter1 As Integer = 0 To Selectdr1.Length - 1
                                                    If Selectdr1(Counter1).Item("PDC_REPTYPE").ToString = "I" Then
                                                        ' Entries without a description get no break before
                                                        ' them, so their values run on directly after the
                                                        ' previous entry's text.
                                                        If Trim(Selectdr1(Counter1).Item("IMM_NORMVAL_DESC").ToString) <> "" Then
                                                            If NormCounter >= 2 Then groupbycontent = groupbycontent & " <br/> "
                                                            groupbycontent = groupbycontent & IIf(IsDBNull(Selectdr1(Counter1).Item("IMM_NORMVAL_DESC")), "", Selectdr1(Counter1).Item("IMM_NORMVAL_DESC") & " ")
                                                        End If
                                                        ' NrcVal, when present, is written in parentheses
                                                        ' after the description and before the numeric
                                                        ' range.
                                                        If Trim(Selectdr1(Counter1).Item("NrcVal").ToString) <> "" Then
                                                            groupbycontent = groupbycontent & IIf(IsDBNull(Selectdr1(Counter1).Item("NrcVal")), "", "(" & Selectdr1(Counter1).Item("NrcVal") & ") ")
                                                        End If
                                                        ' A zero bound counts as absent. Both bounds
                                                        ' positive gives from - to, only from positive gives
                                                        ' the lower value, and only to positive gives the
                                                        ' upper value. Both zero writes no range. Example:
                                                        ' from 0 and to 5 prints just 5.
                                                        If (Selectdr1(Counter1).Item("IMM_NORMVAL_from") > 0 And Selectdr1(Counter1).Item("IMM_NORMVAL_to") > 0) Then
                                                            groupbycontent = groupbycontent & Selectdr1(Counter1).Item("IMM_NORMVAL_from")
                                                            groupbycontent = groupbycontent & " - "
                                                            groupbycontent = groupbycontent & Selectdr1(Counter1).Item("IMM_NORMVAL_to")
                                                        ElseIf (Selectdr1(Counter1).Item("IMM_NORMVAL_from") > 0 And Selectdr1(Counter1).Item("IMM_NORMVAL_to") = 0) Then
                                                            groupbycontent = groupbycontent & Selectdr1(Counter1).Item("IMM_NORMVAL_from")
                                                        ElseIf (Selectdr1(Counter1).Item("IMM_NORMVAL_from") = 0 And Selectdr1(Counter1).Item("IMM_NORMVAL_to") > 0) Then
                                                            groupbycontent = groupbycontent & Selectdr1(Counter1).Item("IMM_NORMVAL_to")
                                                        End If
                                                        NormCounter = NormCounter + 1
                                                    End If
                                                Next Counter1

                                                groupbycontent = groupbycontent + "</td>"
                                            Else
                                                ' For N and X rows, a text result shows TSC_NORMAL
                                                ' as its normal value, while a numeric result builds
                                                ' the range from TSN_FROM_NORM and TSN_TO_NORM.
                                                If Not IsDBNull(FilteredLabResult(Counter).Item("TSC_RESULT")) And Not FilteredLabResult(Counter).Item("TSC_RESULT").ToString.Trim = "" Then
                                                    groupbycontent = groupbycontent & "<td class='TableData'>" & IIf(IsDBNull(FilteredLabResult(Counter).Item("TSC_NORMAL")), "", FilteredLabResult(Counter).Item("TSC_NORMAL")) & "</td>"
                                                ElseIf Not IsDBNull(FilteredLabResult(Counter).Item("TSN_RESULT")) And Not FilteredLabResult(Counter).Item("TSN_RESULT").ToString.Trim = "" Then
                                                    If IsNumeric(FilteredLabResult(Counter).Item("TSN_FROM_NORM")) And IsNumeric(FilteredLabResult(Counter).Item("TSN_TO_NORM")) Then

                                                        ' A non-negative upper bound prints as from-to, each
                                                        ' formatted with at most two decimals and no
                                                        ' trailing zeros; for example, 3.456 and 10 print as
                                                        ' 3.46-10. A negative upper bound prints on its own.
                                                        If FilteredLabResult(Counter).Item("TSN_TO_NORM") >= 0 Then
                                                            ' A zero lower bound is written as a literal 0
                                                            ' rather than through Format.
                                                            If FilteredLabResult(Counter).Item("TSN_FROM_NORM") = 0 Then
                                                                groupbycontent = groupbycontent + "<td class='TableData'>" & "0"
                                                            Else
                                                                groupbycontent = groupbycontent + "<td class='TableData'>" & Format(FilteredLabResult(Counter).Item("TSN_FROM_NORM"), "###0.##")
                                                            End If
                                                            groupbycontent = groupbycontent + "-" & Format(FilteredLabResult(Counter).Item("TSN_TO_NORM"), "###0.##") & "</td>"
                                                        Else
                                                            groupbycontent = groupbycontent + "<td class='TableData'>" & Format(FilteredLabResult(Counter).Item("TSN_TO_NORM"), "###0.##") & "</td>"
                                                        End If

                                                    Else
                                                        ' Non-numeric bounds, or a row with neither result
                                                        ' filled, leave the normal value cell empty so the
                                                        ' row keeps its column count.
                                                        groupbycontent = groupbycontent & "<td class='TableData'>" & "" & "</td>"
                                                    End If
                                                Else
                                                    groupbycontent = groupbycontent & "<td class='TableData'>" & "" & "</td>"
                                                End If
                                            End If
                                            ' The row closes with unit, verification date, remarks
                                            ' and advice cells. That gives seven cells in the D
                                            ' view and eight in the G and P views, matching each
                                            ' header.
                                            groupbycontent = groupbycontent & "<td class='TableData'>" & FilteredLabResult(Counter).Item("TSC_UNITS") & "      </td>" _
                                            & "<td class='TableData '>" & IIf(IsDBNull(FilteredLabResult(Counter).Item("ResultVerifiedDate")), "", FilteredLabResult(Counter).Item("ResultVerifiedDate")) & "</td>" _
                                            & "<td class='TableData TValue '>" & FilteredLabResult(Counter).Item("TESTREMARKS") & "</td>" _
                                            & "<td class='TableData TValue '>" & FilteredLabResult(Counter).Item("tsc_advice") & "</td></tr>"
                                            ' An extra row follows when either remark column is
                                            ' not null. With patient-informed remarks present, the
                                            ' status remarks take three columns and the patient
                                            ' remarks four; otherwise the status remarks span
                                            ' seven. The status label is written even when only
                                            ' patient remarks exist, and both texts are trimmed
                                            ' and HTML-encoded.
                                            If Not IsDBNull(FilteredLabResult(Counter).Item("DoctorViewRemarks")) Or Not IsDBNull(FilteredLabResult(Counter).Item("PatientInformRemarks")) Then
                                                groupbycontent = groupbycontent + "<tr>"
                                                If Not IsDBNull(FilteredLabResult(Counter).Item("PatientInformRemarks")) Then
                                                    groupbycontent = groupbycontent + "<td colspan='3' style='white-space: normal;word-break: break-word;'>"
                                                Else
                                                    groupbycontent = groupbycontent + "<td colspan='7'>"
                                                End If

                                                groupbycontent = groupbycontent + "<div>"
                                                groupbycontent = groupbycontent + "    <span style='border-radius: 0px 10px 10px 0px;font-weight:bold;'>Investigation status remarks : </span>"
                                                If Not IsDBNull(FilteredLabResult(Counter).Item("DoctorViewRemarks")) Then
                                                    groupbycontent = groupbycontent + "    <span>" & Server.HtmlEncode(Trim(FilteredLabResult(Counter).Item("DoctorViewRemarks"))) & "</span> "
                                                End If
                                                groupbycontent = groupbycontent + "</div></td>"
                                                If Not IsDBNull(FilteredLabResult(Counter).Item("PatientInformRemarks")) Then
                                                    groupbycontent = groupbycontent + "   <td colspan='4' style='white-space: normal;word-break: break-word;'><div> <span style='border-radius: 0px 10px 10px 0px;font-weight:bold;'>Patient Informed remarks : </span>"
                                                    groupbycontent = groupbycontent + "    <span>" & Server.HtmlEncode(Trim(FilteredLabResult(Counter).Item("PatientInformRemarks"))) & "</span> </div></td>"
                                                End If
                                                groupbycontent = groupbycontent + "</tr>"
                                                groupbycontent = groupbycontent + "<div class='Clear'></div>"
                                            End If
                                        End If
                                        ' Flag increases for every I, N or X row handled outside
                                        ' the Other type, including hidden rows that wrote
                                        ' nothing. It never decreases, so later NIXString calls
                                        ' see the running count.
                                        Flag = (Flag + 1)
                                    End If
                                ' Histopathology-style reports fetch the detail rows for this
                                ' sample and count and keep only those whose main sub procedure
                                ' equals this row's procedure. One block is written per kept row.
                                Case "H", "J", "K"
                                    groupbycontent = groupbycontent + NIXString(Flag, "")
                                    testContent.Clear()
                                    testContent.Append("")

                                    Dim HospitalSettings As New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
                                    ' Hospital settings are fetched again for every such result
                                    ' row. Only DisplayBiopsyInfo is used, to choose between the
                                    ' Lab Number and Biopsy Number labels.
                                    HospitalSettings = objSettBLL.GetHospitalSettings()
                                    Dim r As DataRow() = objCLabresult.GetHistopathology(FilteredLabResult(Counter).Item("BMC_SLNO"), FilteredLabResult(Counter).Item("BMC_CNT")).Select("TSC_MAIN_PDCODESUB='" & FilteredLabResult(Counter).Item("PD_CODE") & "'")

                                    ' With no matching detail rows, HplcTable becomes an empty
                                    ' table, so the loop below does nothing and only the test
                                    ' title is written.
                                    If r.Count > 0 Then
                                        HplcTable = r.CopyToDataTable
                                    Else
                                        HplcTable = New DataTable
                                    End If

                                    ' The test title is written once per result row, before any
                                    ' detail blocks.
                                    groupbycontent = groupbycontent & "<div  id='DivTests' class='Tests'>Test : " & FilteredLabResult(Counter).Item("pdc_desc").ToString & "</div>"

                                    For Counter1 As Integer = 0 To HplcTable.Rows.Count - 1

                                        ' Categorize receives the previous and current grouping
                                        ' keys along with the group description, date and print
                                        ' name, and its output opens each detail block.
                                        testContent.Append(Categorize(vPrevColl, vCurColl, FilteredLabResult(Counter).Item("PGC_DESC"), FilteredLabResult(Counter).Item("BMD_DATE"), FilteredLabResult(Counter).Item("PDC_PRINT")))
                                        testContent.Append("<div class='ReportHeader'>Result Verified:</div>" & IIf(IsDBNull(FilteredLabResult(Counter).Item("ResultVerifiedDate")), "", FilteredLabResult(Counter).Item("ResultVerifiedDate")) & "<br />")
                                        testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")


                                        testContent.Append("<tr>")

                                        ' Each of the three date cells is written even when the
                                        ' date is null, so the row keeps three columns and matches
                                        ' the colspan 3 specimen row below.
                                        If Not IsDBNull(HplcTable.Rows(Counter1).Item("HPD_COLLECT")) Then
                                            testContent.Append("<td class='TableData'>" & "Collected Date:" & objGen.GetDateString(HplcTable.Rows(Counter1).Item("HPD_COLLECT"), "dd/MM/yyyy") & "</td>")
                                        Else
                                            testContent.Append("<td></td>")
                                        End If

                                        If Not IsDBNull(HplcTable.Rows(Counter1).Item("HPD_RECVD")) Then
                                            testContent.Append("<td class='TableData'>" & "Received Date:" & objGen.GetDateString(HplcTable.Rows(Counter1).Item("HPD_RECVD"), "dd/MM/yyyy") & "</td>")
                                        Else
                                            testContent.Append("<td></td>")
                                        End If

                                        If Not IsDBNull(HplcTable.Rows(Counter1).Item("HPD_REPORTON")) Then
                                            testContent.Append("<td class='TableData'>" & "Reported Date:" & objGen.GetDateString(HplcTable.Rows(Counter1).Item("HPD_REPORTON"), "dd/MM/yyyy") & "</td>")
                                        Else
                                            testContent.Append("<td></td>")
                                        End If
                                        testContent.Append("</tr>")

                                        ' Pattern that detects markup. The first alternative
                                        ' matches a tag with a space followed later by /> or / >,
                                        ' or one of the listed void names. The second matches a
                                        ' tag closed by the same name through the back-reference.
                                        ' Without Singleline the dot stops at a line break, so a
                                        ' paired tag counts only when it opens and closes on one
                                        ' line. IgnoreCase lets upper-case tags match [a-z].
                                        Dim pattern As String = "<(?=.*? .*?\/ ?>|br|hr|input|!--|wbr)[a-z]+.*?>|<([a-z]+).*?<\/\1>"
                                        Dim options As System.Text.RegularExpressions.RegexOptions = System.Text.RegularExpressions.RegexOptions.IgnoreCase

                                        Dim strReplace As String = ""
                                        Dim Specimenbool As Boolean = True
                                        ' The first pass keeps stored markup usable: every
                                        ' ampersand is spaced out, then the known entities are
                                        ' rejoined. For example, a&b becomes a & b while &amp;
                                        ' comes back with a leading space. The quote, dash and
                                        ' apostrophe entities return padded with spaces, and each
                                        ' <br /> is wrapped in a span.
                                        Dim strspecimen = HplcTable.Rows(Counter1)("HPC_SPECIMEN").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                                        Dim mspecimenHTML As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(strspecimen, pattern, options)
                                        ' strReplace ends up holding the last match. Only whether
                                        ' any match was found matters below; the matched text
                                        ' itself is not used.
                                        For Each mHtml As System.Text.RegularExpressions.Match In mspecimenHTML
                                            strReplace = mHtml.Value
                                        Next
                                        ' When no markup is found, the field is treated as plain
                                        ' text and rebuilt from the raw column. The rebuild
                                        ' escapes &, < and >, each with a leading space, and turns
                                        ' line breaks into <br />. CRLF is replaced before lone CR
                                        ' and LF, so a Windows line break yields one <br /> rather
                                        ' than two. Example: 5<7 becomes 5 &lt;7.
                                        If strReplace = "" Then
                                            Specimenbool = False
                                            strspecimen = HplcTable.Rows(Counter1)("HPC_SPECIMEN").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                                        End If


                                        ' The specimen row spans all three date columns so it sits
                                        ' under them as a single full-width cell.
                                        testContent.Append("<tr><td class='TableData' colspan='3'><b>Specimen#:</b>" & strspecimen & "</td></tr>")
                                        testContent.Append("</tbody></table>")

                                        ' DisplayBiopsyInfo N labels LAB_NO as Lab Number; any
                                        ' other value labels it Biopsy Number.
                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>" & IIf(HospitalSettings.DisplayBiopsyInfo = "N", "Lab Number", "Biopsy Number") & "</div><br />")
                                        testContent.Append("<div><article>" + HplcTable.Rows(Counter1).Item("LAB_NO").ToString + "</article></div>") 'Biopsy Number



                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Type of Specimen:</div><br />")


                                        ' Site taken goes through the same two-path treatment as
                                        ' the specimen. It is kept as markup when the pattern
                                        ' finds any, and escaped with line breaks converted
                                        ' otherwise.
                                        Dim strsitetaken = HplcTable.Rows(Counter1)("HPC_SITETAKEN").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                                        ' strReplace must be reset before each field; otherwise a
                                        ' match left over from the previous field would make plain
                                        ' text look like markup.
                                        strReplace = ""
                                        Dim mspecimenHTML3 As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(strsitetaken, pattern, options)
                                        For Each mHtml3 As System.Text.RegularExpressions.Match In mspecimenHTML3
                                            strReplace = mHtml3.Value
                                        Next
                                        If strReplace = "" Then
                                            Specimenbool = False
                                            strsitetaken = HplcTable.Rows(Counter1)("HPC_SITETAKEN").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                                        End If

                                        testContent.Append("<div><article>" + strsitetaken + "</article></div>")




                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Clinical Details:</div><br />")

                                        ' Clinical details, and the history, gross, microscopic,
                                        ' diagnosis, comment and addendum fields after it, repeat
                                        ' the same sequence. Each resets strReplace, runs the
                                        ' first pass, tests the pattern and falls back to
                                        ' escaping.
                                        Dim strclinical = "" & HplcTable.Rows(Counter1)("HPC_CLINICAL").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                                        strReplace = ""
                                        Specimenbool = True
                                        Dim mspecimenHTML1 As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(strclinical, pattern, options)
                                        For Each mHtml1 As System.Text.RegularExpressions.Match In mspecimenHTML1
                                            strReplace = mHtml1.Value
                                        Next
                                        If strReplace = "" Then
                                            Specimenbool = False
                                            strclinical = HplcTable.Rows(Counter1)("HPC_CLINICAL").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                                        End If


                                        testContent.Append("<div ><article>" + strclinical + "</article></div>")

                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Provisional Clinical Diagnosis:</div><br />")


                                        ' The HPC_HISTORY column fills the section headed
                                        ' Provisional Clinical Diagnosis.
                                        Dim strHistory = "" & HplcTable.Rows(Counter1)("HPC_HISTORY").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                                        strReplace = ""
                                        Specimenbool = True
                                        Dim mspecimenHTML4 As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(strHistory, pattern, options)
                                        For Each mHtml4 As System.Text.RegularExpressions.Match In mspecimenHTML4
                                            strReplace = mHtml4.Value
                                        Next
                                        If strReplace = "" Then
                                            Specimenbool = False
                                            strHistory = HplcTable.Rows(Counter1)("HPC_HISTORY").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                                        End If


                                        testContent.Append("<div><article>" + strHistory + "</article></div>")

                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Gross Description:</div><br />")
                                        ' HPC_MACROSCOPIC fills the Gross Description section, and
                                        ' HPC_MICROSCOPIC below fills Microscopic Description.
                                        Dim strMacroscopic = "" & HplcTable.Rows(Counter1)("HPC_MACROSCOPIC").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                                        strReplace = ""
                                        Specimenbool = True
                                        Dim mspecimenHTML5 As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(strMacroscopic, pattern, options)
                                        For Each mHtml5 As System.Text.RegularExpressions.Match In mspecimenHTML5
                                            strReplace = mHtml5.Value
                                        Next
                                        If strReplace = "" Then
                                            Specimenbool = False
                                            strMacroscopic = HplcTable.Rows(Counter1)("HPC_MACROSCOPIC").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                                        End If

                                        testContent.Append("<div ><article>" + strMacroscopic + "</article></div>")

                                        testContent.Append("<div class='ReportHeader' style='font-size:15px;'>Microscopic Description:</div><br />")
                                        Dim strMicroscopic = "" & HplcTable.Rows(Counter1)("HPC_MICROSCOPIC").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                                        strReplace = ""
                                        Specimenbool = True
                                        Dim mspecimenHTML6 As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(strMicroscopic, pattern, options)
                                        For Each mHtml6 As System.Text.RegularExpressions.Match In mspecimenHTML6
                                            strReplace = mHtml6.Value
                                        Next
                                        If strReplace = "" Then
                                            Specimenbool = False
                                            strMicroscopic = HplcTable.Rows(Counter1)("HPC_MICROSCOPIC").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                                        End If

                                        testContent.Append("<div ><article>" + strMicroscopic + "</article></div>")

                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Diagnosis:</div><br />")
                                        Dim strDiagnosis = "" & HplcTable.Rows(Counter1)("HPC_DIAGNOSIS").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                                        strReplace = ""
                                        Specimenbool = True
                                        Dim mspecimenHTML8 As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(strDiagnosis, pattern, options)
                                        For Each mHtml8 As System.Text.RegularExpressions.Match In mspecimenHTML8
                                            strReplace = mHtml8.Value
                                        Next
                                        If strReplace = "" Then
                                            Specimenbool = False
                                            strDiagnosis = HplcTable.Rows(Counter1)("HPC_DIAGNOSIS").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                                        End If

                                        testContent.Append("<div><article>" + strDiagnosis + "</article></div>")
                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Comment:</div><br />")

                                        ' The comment text comes from HDC_COMMENTDETL, a different
                                        ' column prefix from the other sections, but it gets the
                                        ' same treatment.
                                        Dim strCommentDetl = "" & HplcTable.Rows(Counter1)("HDC_COMMENTDETL").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                                        strReplace = ""
                                        Specimenbool = True
                                        Dim mspecimenHTML9 As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(strCommentDetl, pattern, options)
                                        For Each mHtml9 As System.Text.RegularExpressions.Match In mspecimenHTML9
                                            strReplace = mHtml9.Value
                                        Next
                                        If strReplace = "" Then
                                            Specimenbool = False
                                            strCommentDetl = HplcTable.Rows(Counter1)("HDC_COMMENTDETL").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                                        End If

                                        testContent.Append("<div ><article>" + strCommentDetl + "</article></div>")

                                        testContent.Append("<div class='ReportHeader' style='font-size:15px;'>Addendum:</div><br />")
                                        ' This Addendum section prints the HPC_ADDENDUM column
                                        ' from the detail row. The addendum entries fetched
                                        ' further down add a second Addendum heading when present.
                                        Dim strAddendum = "" & HplcTable.Rows(Counter1)("HPC_ADDENDUM").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                                        strReplace = ""
                                        Specimenbool = True
                                        Dim mspecimenHTML7 As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(strAddendum, pattern, options)
                                        For Each mHtml7 As System.Text.RegularExpressions.Match In mspecimenHTML7
                                            strReplace = mHtml7.Value
                                        Next
                                        If strReplace = "" Then
                                            Specimenbool = False
                                            strAddendum = HplcTable.Rows(Counter1)("HPC_ADDENDUM").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                                        End If

                                        testContent.Append("<div ><article>" + strAddendum + "</article></div>")

                                        Dim objCLabresult1 As New Cylaza.Sysatro.CAS.Domain.LabResultBLL()
                                        Dim dInterPretation1 As DataTable
                                        ' The footer note comes from an interpretation lookup
                                        ' keyed by sample, count and the procedure code passed
                                        ' twice, with fixed flags N, Y and P. Only the first
                                        ' returned row is used, and the lookup is repeated for
                                        ' each detail row of the same result.
                                        dInterPretation1 = objCLabresult1.GetInterPretation(FilteredLabResult(Counter).Item("BMC_SLNO"), FilteredLabResult(Counter).Item("BMC_CNT"), FilteredLabResult(Counter).Item("PD_CODE"), FilteredLabResult(Counter).Item("PD_CODE"), "N", "Y", "P")
                                        If Not dInterPretation1 Is Nothing AndAlso dInterPretation1.Rows.Count > 0 AndAlso Not IsDBNull(dInterPretation1.Rows(0)("interepretation")) Then
                                            testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Footer Note:</div><br />")
                                            ' pre-wrap keeps the interpretation's own line breaks
                                            ' and spacing without converting them to <br />.
                                            testContent.Append("<div style='white-space: pre-wrap;'><article>" & dInterPretation1.Rows(0)("interepretation") & "</article></div>")
                                        End If


                                        ' A detail row whose Tsc_Addendumentered is anything other
                                        ' than N gets every addendum entry for its sample, count,
                                        ' procedure and sub procedure. The entries are fetched
                                        ' with the EMR source flag and written in the order
                                        ' returned.
                                        If HplcTable.Rows(Counter1).Item("Tsc_Addendumentered") <> "N" Then
                                            testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Addendum:</div>")
                                            Dim dtblAddendum As DataTable = objCLabresult.GetAddendumResultEntry(HplcTable.Rows(Counter1).Item("bmc_slno"), HplcTable.Rows(Counter1).Item("bmc_cnt"), HplcTable.Rows(Counter1).Item("pd_code"), HplcTable.Rows(Counter1).Item("tsc_pdcodesub"), "EMR")
                                            For cnt As Integer = 0 To dtblAddendum.Rows.Count - 1
                                                testContent.Append("<div ><article>" & dtblAddendum.Rows(cnt).Item("Aec_Data") & "</article></div><br/>")
                                            Next
                                        End If
                                    Next
                                    ' The buffer is copied once, after all detail blocks, so the
                                    ' blocks follow the test title in detail-row order.
                                    groupbycontent = groupbycontent & testContent.ToString
                                ' Microbiology culture: header fields come from the first detail
                                ' row only. Every detail row, including the first, adds one
                                ' antibiotic sensitivity row.
                                Case "M", "C"
                                    groupbycontent = groupbycontent + NIXString(Flag, "")
                                    MicroTable = objCLabresult.GetMicrobiology(FilteredLabResult(Counter).Item("BMC_SLNO"), FilteredLabResult(Counter).Item("BMC_CNT").ToString, "", "")
                                    groupbycontent = groupbycontent + "<br/>"
                                    groupbycontent = groupbycontent + "<table class='SubText' style='height: 25px;width:100%;'><tr>"
                                    groupbycontent = groupbycontent & "<td>Test : <b>" & FilteredLabResult(Counter).Item("PDC_PRINT").ToString & "</b></td>"
                                    groupbycontent = groupbycontent & "<td></td>"
                                    groupbycontent = groupbycontent & "</tr></table><br/>"
                                    testContent.Clear()
                                    testContent.Append("")

                                    ' With no microbiology rows, only the test title is written,
                                    ' because both the header block and the closing of the
                                    ' sensitivity table are guarded by the same count check.
                                    If MicroTable.Rows.Count > 0 Then
                                        testContent.Append(Categorize(vPrevColl, vCurColl, FilteredLabResult(Counter).Item("PGC_DESC"), FilteredLabResult(Counter).Item("BMD_DATE"), FilteredLabResult(Counter).Item("PDC_PRINT")))
                                        testContent.Append("<div class='ReportHeader' style='font-size:15px;'>Investigation:</div><div style='font-size:13px;padding: 3px;'>" & MicroTable.Rows(0).Item("MIC_DESC") & "</div><br />")
                                        testContent.Append("<div class='ReportHeader' style='font-size:15px;'>Date:</div><div style='font-size:13px;padding: 3px;'>" & MicroTable.Rows(0).Item("BMD_COLL") & "</div><br />")
                                        testContent.Append("<div class='ReportHeader' style='font-size:15px;'>Specimen:</div><div style='font-size:13px;padding: 3px;'>" & MicroTable.Rows(0).Item("SMC_DESC") & "</div><br />")
                                        testContent.Append("<div class='ReportHeader' style='font-size:15px;'>Specimen Type:</div><div style='font-size:13px;padding: 3px;'>" & MicroTable.Rows(0).Item("MRC_FLUIDTYPE") & "</div><br />")
                                        ' Smear, verification date and culture report are written
                                        ' only when not null, whereas investigation, date,
                                        ' specimen and specimen type are always written.
                                        If Not IsDBNull(MicroTable.Rows(0).Item("MRC_SMEAR")) Then
                                            testContent.Append("<div class='ReportHeader' style='font-size:15px;'>Smear/Deposit:</div><div style='font-size:13px;padding: 3px;'>" & MicroTable.Rows(0).Item("MRC_SMEAR") & "</div><br />")
                                        End If
                                        If Not (IsDBNull(FilteredLabResult(Counter).Item("ResultVerifiedDate"))) Then
                                            testContent.Append("<div class='ReportHeader' style='font-size:15px;'>Result Verified:</div><div style='font-size:13px;padding: 3px;'>" & FilteredLabResult(Counter).Item("ResultVerifiedDate") & "</div><br />")
                                        End If
                                        If Not IsDBNull(MicroTable.Rows(0).Item("MRC_CULTUREREPORT")) Then
                                            testContent.Append("<div class='ReportHeader' style='font-size:15px;'>Culture Report:</div><div style='font-size:13px;padding: 3px;'>" & MicroTable.Rows(0).Item("MRC_CULTUREREPORT") & "</div><br />")
                                        End If

                                        testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")

                                        testContent.Append("<tr><td class='TableHead'>Organism Isolated: </td><td class='TableHead'>Growth/Colony/ml:</td></tr>")


                                        ' Up to four organism lines are written, each when either
                                        ' its organism or its growth value is present. The number
                                        ' prefix is fixed, so a missing second organism leaves a
                                        ' gap such as 1. followed by 3.
                                        If Not IsDBNull(MicroTable.Rows(0).Item("ORC_DESC1")) Or Not IsDBNull(MicroTable.Rows(0).Item("GRC_DESC1")) Then
                                            testContent.Append("<tr><td class='TableData'>" & "1." & MicroTable.Rows(0).Item("ORC_DESC1") & " </td><td class='TableData'>" & "1." & MicroTable.Rows(0).Item("GRC_DESC1") & "</td></tr>")
                                        End If

                                        If Not IsDBNull(MicroTable.Rows(0).Item("ORC_DESC2")) Or Not IsDBNull(MicroTable.Rows(0).Item("GRC_DESC2")) Then
                                            testContent.Append("<tr><td class='TableData'>" & "2." & MicroTable.Rows(0).Item("ORC_DESC2") & " </td><td class='TableData'>" & "2." & MicroTable.Rows(0).Item("GRC_DESC2") & "</td></tr>")
                                        End If

                                        If Not IsDBNull(MicroTable.Rows(0).Item("ORC_DESC3")) Or Not IsDBNull(MicroTable.Rows(0).Item("GRC_DESC3")) Then
                                            testContent.Append("<tr><td class='TableData'>" & "3." & MicroTable.Rows(0).Item("ORC_DESC3") & " </td><td class='TableData'>" & "3." & MicroTable.Rows(0).Item("GRC_DESC3") & "</td></tr>")
                                        End If

                                        If Not IsDBNull(MicroTable.Rows(0).Item("ORC_DESC4")) Or Not IsDBNull(MicroTable.Rows(0).Item("GRC_DESC4")) Then
                                            testContent.Append("<tr><td class='TableData'>" & "4." & MicroTable.Rows(0).Item("ORC_DESC4") & " </td><td class='TableData'>" & "4." & MicroTable.Rows(0).Item("GRC_DESC4") & "</td></tr>")
                                        End If

                                        testContent.Append("</tbody></table>")
                                        testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>ANTIBIOTIC SENSITIVITY</b></h4>")

                                        testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")

                                        testContent.Append("<tr><td class='TableHead' width='40%'><b>Antibiotics</b></td><td class='TableHead' colspan='4' width='40%' align='left'><b>Sensitivity</b></td><td class='TableHead' width='20%'><b>Min. Zone</b></td></tr>")

                                    End If

                                    ' One row per detail record with four sensitivity cells and
                                    ' the minimum zone, which lines up with the colspan 4
                                    ' Sensitivity heading.
                                    For Counter1 As Integer = 0 To MicroTable.Rows.Count - 1
                                        testContent.Append("<tr><td class='TableData'>" & MicroTable.Rows(Counter1).Item("ANC_DESC") & " </td><td class='TableData'>" & MicroTable.Rows(Counter1).Item("MRC_SEN1") & "</td>")
                                        testContent.Append("<td class='TableData'>" & MicroTable.Rows(Counter1).Item("MRC_SEN2") & "</td><td class='TableData'>" & MicroTable.Rows(Counter1).Item("MRC_SEN3") & "</td>")

                                        testContent.Append("<td class='TableData'>" & MicroTable.Rows(Counter1).Item("MRC_SEN4") & "</td><td class='TableData'>" & MicroTable.Rows(Counter1).Item("ANC_MINIMUM") & "</td></tr>")
                                    Next
                                    If MicroTable.Rows.Count > 0 Then
                                        testContent.Append("</tbody></table>")
                                        testContent.Append("<div style='padding:1px;'><span style='color:red;'>*</span><span> S - Sensitive R - Resistant I - Intermediate MS - Moderately sensitive</span></div><br />")

                                    End If

                                    groupbycontent = groupbycontent & testContent.ToString
                                ' Glucose tolerance: sample date and time come from the first
                                ' detail row. Each detail row adds one line with blood result,
                                ' unit, normal value, urine result and urine unit.
                                Case "G"
                                    groupbycontent = groupbycontent + NIXString(Flag, "")
                                    GtcTable = objCLabresult.GetGlucoseToleranceTest(FilteredLabResult(Counter).Item("BMC_SLNO"), FilteredLabResult(Counter).Item("BMC_CNT").ToString)
                                    testContent.Clear()
                                    testContent.Append("")

                                    If GtcTable.Rows.Count > 0 Then
                                        testContent.Append(Categorize(vPrevColl, vCurColl, FilteredLabResult(Counter).Item("PGC_DESC"), FilteredLabResult(Counter).Item("BMD_DATE"), FilteredLabResult(Counter).Item("PDC_PRINT")))

                                        Dim vdate1 As Date = GtcTable.Rows(0)("BMD_COLL")
                                        ' The time is formatted separately with invariant culture,
                                        ' giving a 12-hour clock with a fixed AM or PM marker.
                                        Dim datetimeStr1 As String = vdate1.ToString("hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Sample Date:</div><div style='font-size:13px;padding: 3px;'>" & objGen.GetDateString(GtcTable.Rows(0).Item("BMD_COLL"), "dd/MM/yyyy") & "</div><br />")
                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Time:</div><div style='font-size:13px;padding: 3px;'>" & datetimeStr1 & "</div><br />")

                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Result Verified:</div><div style='font-size:13px;padding: 3px;'>" & IIf(IsDBNull(FilteredLabResult(Counter).Item("ResultVerifiedDate")), "", FilteredLabResult(Counter).Item("ResultVerifiedDate")) & "</div><br />")
                                        testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>GTT Report</b></h4>")
                                        testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")

                                        ' Two header rows are written. The first spans a blood
                                        ' label over result and unit and a urine label over the
                                        ' last two columns, with the Normal column between them.
                                        ' The second names the six columns that each data row
                                        ' fills.
                                        testContent.Append("<tr><td class='' width='30%'> </td>")
                                        testContent.Append("<td class='' colspan='2' width='10%' align='center'>Blood Glouse</td>")
                                        testContent.Append("<td class=''  width='10%' align='center'></td>")
                                        testContent.Append("<td class='' colspan='2' width='10%' align='center'>Urine Glouse</td></tr>")
                                        testContent.Append("<tr><td class='TableHead' > Test</td>")
                                        testContent.Append("<td class='TableHead'  align='right'>Result</td>")
                                        testContent.Append("<td class='TableHead'  align='left'>Unit</td>")
                                        testContent.Append("<td class='TableHead'  align='center'>Normal</td>")
                                        testContent.Append("<td class='TableHead' align='right'>Result</td></td>")
                                        testContent.Append("<td class='TableHead' align='left'>Unit</td></tr>")

                                    End If

                                    For Counter1 As Integer = 0 To GtcTable.Rows.Count - 1

                                        testContent.Append("<tr><td class='TableData'>" & GtcTable.Rows(Counter1).Item("gtc_desc") & " </td>")
                                        testContent.Append("<td class='TableData' align='right'>" & GtcTable.Rows(Counter1).Item("GTC_FAST") & "</td><td class='TableData' align='left'>" & GtcTable.Rows(Counter1).Item("GTC_UNIT") & "</td>")
                                        testContent.Append("<td class='TableData' align='center'>" & GtcTable.Rows(Counter1).Item("GTC_NORMAL") & "</td><td class='TableData' align='right'>" & GtcTable.Rows(Counter1).Item("GTC_URINE") & "</td>")
                                        testContent.Append("<td class='TableData' align='left'>" & GtcTable.Rows(Counter1).Item("gtc_urunit") & "</td></tr>")

                                    Next

                                    groupbycontent = groupbycontent & testContent.ToString
                                ' Differential count: ten columns per detail row. The header and
                                ' the closing tag are written only when rows exist, so an empty
                                ' result adds only the NIXString output.
                                Case "D"
                                    groupbycontent = groupbycontent + NIXString(Flag, "")
                                    DifferentialTable = objCLabresult.GetDifferentialCountResult(FilteredLabResult(Counter).Item("BMC_SLNO"), FilteredLabResult(Counter).Item("BMC_CNT").ToString)
                                    testContent.Clear()
                                    testContent.Append("")

                                    If DifferentialTable.Rows.Count > 0 Then
                                        testContent.Append(Categorize(vPrevColl, vCurColl, FilteredLabResult(Counter).Item("PGC_DESC"), FilteredLabResult(Counter).Item("BMD_DATE"), FilteredLabResult(Counter).Item("PDC_PRINT")))
                                        testContent.Append("<div class='ReportHeader'>Result Verified:</div>" & IIf(IsDBNull(FilteredLabResult(Counter).Item("ResultVerifiedDate")), "", FilteredLabResult(Counter).Item("ResultVerifiedDate")) & "<br />")
                                        testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")
                                        testContent.Append("<tr><td class='TableHead' width='10%'  align='right'>Neutro</td>")
                                        testContent.Append("<td class='TableHead'  width='10%' align='right'>Lymph</td>")
                                        testContent.Append("<td class='TableHead'  width='10%' align='right'>Eosin</td>")
                                        testContent.Append("<td class='TableHead'  width='10%' align='right'>Mono</td>")
                                        testContent.Append("<td class='TableHead'  width='10%' align='right'>Baso</td>")
                                        testContent.Append("<td class='TableHead'  width='10%' align='right'>Blast</td>")
                                        testContent.Append("<td class='TableHead'  width='10%' align='right'>P.Myelo</td>")
                                        testContent.Append("<td class='TableHead'  width='10%' align='right'>Myelo</td>")
                                        testContent.Append("<td class='TableHead'  width='10%' align='right'>Mmyelo</td>")
                                        testContent.Append("<td class='TableHead'  width='10%' align='left'>Others</td></tr>")
                                    End If

                                    For Counter1 As Integer = 0 To DifferentialTable.Rows.Count - 1
                                        testContent.Append("<tr><td class='TableData' align='right'>" & DifferentialTable.Rows(Counter1).Item("dcc_neutro") & " </td>")
                                        testContent.Append("<td class='TableData' align='right'>" & DifferentialTable.Rows(Counter1).Item("dcc_lymph") & "</td>")
                                        testContent.Append("<td class='TableData' align='right'>" & DifferentialTable.Rows(Counter1).Item("dcc_eosin") & "</td>")
                                        testContent.Append("<td class='TableData' align='right'>" & DifferentialTable.Rows(Counter1).Item("dcc_mono") & "</td>")
                                        testContent.Append("<td class='TableData' align='right'>" & DifferentialTable.Rows(Counter1).Item("dcc_baso") & "</td>")
                                        testContent.Append("<td class='TableData' align='right'>" & DifferentialTable.Rows(Counter1).Item("dcc_blast") & "</td>")
                                        testContent.Append("<td class='TableData' align='right'>" & DifferentialTable.Rows(Counter1).Item("dcc_pmyelo") & "</td>")
                                        testContent.Append("<td class='TableData' align='right'>" & DifferentialTable.Rows(Counter1).Item("dcc_myelo") & "</td>")
                                        testContent.Append("<td class='TableData' align='right'>" & DifferentialTable.Rows(Counter1).Item("dcc_mmyelo") & "</td>")
                                        testContent.Append("<td class='TableData' align='left'>" & DifferentialTable.Rows(Counter1).Item("dcc_others") & "</td></tr>")
                                    Next

                                    If DifferentialTable.Rows.Count > 0 Then
                                        testContent.Append("</tbody></table>")
                                    End If
                                    groupbycontent = groupbycontent & testContent.ToString
                                ' Antibiotic history: one line per detail row with antibiotic
                                ' taken, antibiotic, dose and duration, then the sensitivity
                                ' legend and the opinion from the first row.
                                Case "P"
                                    groupbycontent = groupbycontent + NIXString(Flag, "")

                                    MicroTable = objCLabresult.GetMicrobiology(FilteredLabResult(Counter).Item("BMC_SLNO"), FilteredLabResult(Counter).Item("BMC_CNT").ToString, "", "")

                                    testContent.Clear()
                                    testContent.Append("")
                                    If MicroTable.Rows.Count > 0 Then

                                        testContent.Append(Categorize(vPrevColl, vCurColl, FilteredLabResult(Counter).Item("PGC_DESC"), FilteredLabResult(Counter).Item("BMD_DATE"), FilteredLabResult(Counter).Item("PDC_PRINT")))
                                        testContent.Append("<div class='ReportHeader'>Result Verified:</div>" & IIf(IsDBNull(FilteredLabResult(Counter).Item("ResultVerifiedDate")), "", FilteredLabResult(Counter).Item("ResultVerifiedDate")) & "<br />")
                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Investigation:</div><div style='font-size:13px;padding: 3px;'>" & MicroTable.Rows(0).Item("MIC_DESC") & "</div><br />")
                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Specimen:</div><div style='font-size:13px;padding: 3px;'>" & MicroTable.Rows(0).Item("SMC_DESC") & "</div><br />")
                                        testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>ANTIBIOTIC SENSITIVITY</b></h4>")
                                        testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")
                                        testContent.Append("<tr><td class='TableHead' width='10%'>Antibiotics Taken </td><td class='TableHead' width='40%'>Antibiotics </td><td class='TableHead'  width='20%' align='right'>Doze</td><td class='TableHead' align='right' width='20%'>Duration</td></tr>")
                                    End If

                                    For Counter1 As Integer = 0 To MicroTable.Rows.Count - 1
                                        testContent.Append("<tr><td class='TableData'>" & MicroTable.Rows(Counter1).Item("MRC_ANTITAKEN") & " </td><td class='TableData'>" & MicroTable.Rows(Counter1).Item("ANC_DESC") & "</td>")
                                        testContent.Append("<td class='TableData' align='right'>" & MicroTable.Rows(Counter1).Item("DOZE") & "</td><td class='TableData'align='right' >" & MicroTable.Rows(Counter1).Item("DURATION") & "</td></tr>")
                                    Next

                                    If MicroTable.Rows.Count > 0 Then
                                        testContent.Append("</tbody></table>")
                                        testContent.Append(" <div style='padding:1px;'><span style='color:red;'>*</span><span> S - Sensitive R - Resistant I - Intermediate MS - Moderately sensitive</span></div><br />")
                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Opinion:</div><div style='font-size:13px;padding: 3px;'>" & MicroTable.Rows(0).Item("MRC_OPINION") & "</div><br/>")

                                    End If

                                    groupbycontent = groupbycontent & testContent.ToString
                                ' Same layout as M and C, but all four organism lines are always
                                ' written even when empty. The last column of each sensitivity row
                                ' shows MRC_OPINION instead of a minimum zone.
                                Case "L"

                                    groupbycontent = groupbycontent + NIXString(Flag, "")
                                    MicroTable = objCLabresult.GetMicrobiology(FilteredLabResult(Counter).Item("BMC_SLNO"), FilteredLabResult(Counter).Item("BMC_CNT").ToString, "", "")
                                    testContent.Clear()
                                    testContent.Append("")

                                    If MicroTable.Rows.Count > 0 Then
                                        testContent.Append(Categorize(vPrevColl, vCurColl, FilteredLabResult(Counter).Item("PGC_DESC"), FilteredLabResult(Counter).Item("BMD_DATE"), FilteredLabResult(Counter).Item("PDC_PRINT")))
                                        testContent.Append("<div class='ReportHeader'>Result Verified:</div>" & IIf(IsDBNull(FilteredLabResult(Counter).Item("ResultVerifiedDate")), "", FilteredLabResult(Counter).Item("ResultVerifiedDate")) & "<br />")
                                        testContent.Append("<div class='ReportHeader' style='font-size:15px;'>Investigation:</div><div style='font-size:13px;padding: 3px;'>" & MicroTable.Rows(0).Item("MIC_DESC") & "</div><br />")
                                        testContent.Append("<div class='ReportHeader' style='font-size:15px;'>Specimen:</div><div style='font-size:13px;padding: 3px;'>" & MicroTable.Rows(0).Item("SMC_DESC") & "</div><br />")
                                        testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")
                                        testContent.Append("<tr><td class='TableHead'>Organism Isolated: </td><td class='TableHead'>Growth/Colony/ml:</td></tr>")
                                        testContent.Append("<tr><td class='TableData'>" & "1." & MicroTable.Rows(0).Item("ORC_DESC1") & " </td><td class='TableData'>" & "1." & MicroTable.Rows(0).Item("GRC_DESC1") & "</td></tr>")
                                        testContent.Append("<tr><td class='TableData'>" & "2." & MicroTable.Rows(0).Item("ORC_DESC2") & " </td><td class='TableData'>" & "2." & MicroTable.Rows(0).Item("GRC_DESC2") & "</td></tr>")
                                        testContent.Append("<tr><td class='TableData'>" & "3." & MicroTable.Rows(0).Item("ORC_DESC3") & " </td><td class='TableData'>" & "3." & MicroTable.Rows(0).Item("GRC_DESC3") & "</td></tr>")
                                        testContent.Append("<tr><td class='TableData'>" & "4." & MicroTable.Rows(0).Item("ORC_DESC4") & " </td><td class='TableData'>" & "4." & MicroTable.Rows(0).Item("GRC_DESC4") & "</td></tr>")
                                        testContent.Append("</tbody></table>")
                                        testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>ANTIBIOTIC SENSITIVITY</b></h4>")
                                        testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")

                                        testContent.Append("<tr><td class='TableHead' width='40%'>Antibiotics </td><td class='TableHead' colspan='4' width='40%' align='center'>Sensitivity</td><td class='TableHead' width='20%'>Comments</td></tr>")
                                    End If

                                    For Counter1 As Integer = 0 To MicroTable.Rows.Count - 1
                                        testContent.Append("<tr><td class='TableData'>" & MicroTable.Rows(Counter1).Item("ANC_DESC") & " </td><td class='TableData'>" & MicroTable.Rows(Counter1).Item("MRC_SEN1") & "</td>")
                                        testContent.Append("<td class='TableData'>" & MicroTable.Rows(Counter1).Item("MRC_SEN2") & "</td><td class='TableData'>" & MicroTable.Rows(Counter1).Item("MRC_SEN3") & "</td>")

                                        testContent.Append("<td class='TableData'>" & MicroTable.Rows(Counter1).Item("MRC_SEN4") & "</td><td class='TableData'>" & MicroTable.Rows(Counter1).Item("MRC_OPINION") & "</td></tr>")
                                    Next
                                    If MicroTable.Rows.Count > 0 Then
                                        testContent.Append("</tbody></table>")
                                        testContent.Append("<div style='padding:1px;'><span style='color:red;'>*</span><span> S - Sensitive R - Resistant I - Intermediate MS - Moderately sensitive</span></div><br />")
                                    End If
                                    groupbycontent = groupbycontent & testContent.ToString
                                ' Free-form result: only the first row's FREEFORMRESULT is used. A
                                ' null or blank value writes just the title, the Categorize output
                                ' and the verification date.
                                Case "F"
                                    groupbycontent = groupbycontent + NIXString(Flag, "")
                                    groupbycontent = groupbycontent + "<br/>"
                                    groupbycontent = groupbycontent + "<table class='SubText' style='height: 15px;width:100%'><tr>"

                                    groupbycontent = groupbycontent & "<td>Test : <b>" & FilteredLabResult(Counter).Item("PDC_PRINT").ToString & "</b></td>"
                                    groupbycontent = groupbycontent & "<td></td>"
                                    groupbycontent = groupbycontent & "</table></tr><br/>"
                                    Dim vFreeform As String = String.Empty

                                    FreeFormTable = objCLabresult.GetFreeFormResult(FilteredLabResult(Counter).Item("BMC_SLNO"), FilteredLabResult(Counter).Item("BMC_CNT").ToString)

                                    testContent.Clear()
                                    testContent.Append("")
                                    If FreeFormTable.Rows.Count > 0 Then
                                        testContent.Append(Categorize(vPrevColl, vCurColl, FilteredLabResult(Counter).Item("PGC_DESC"), FilteredLabResult(Counter).Item("BMD_DATE"), FilteredLabResult(Counter).Item("PDC_PRINT")))
                                        testContent.Append("<div class='ReportHeader'>Result Verified:</div>" & IIf(IsDBNull(FilteredLabResult(Counter).Item("ResultVerifiedDate")), "", FilteredLabResult(Counter).Item("ResultVerifiedDate")) & "<br />")
                                        vFreeform = IIf(IsDBNull(FreeFormTable.Rows(0).Item("FREEFORMRESULT")), "", FreeFormTable.Rows(0).Item("FREEFORMRESULT"))


                                        If vFreeform.Trim <> "" Then
                                            ' Stored <br /> tags become carriage returns, and the
                                            ' remaining angle brackets are swapped for placeholder
                                            ' tokens before NL2BR runs; the tokens become &lt; and
                                            ' &gt; afterwards. Because the tokens are restored
                                            ' only after NL2BR, anything NL2BR adds stays as
                                            ' markup while the text's own brackets print
                                            ' literally. Example: a<br />b<c goes in as a, a
                                            ' carriage return and b@@^^@@@c, and comes out ending
                                            ' in b&lt;c.
                                            vFreeform = vFreeform.Replace("<br />", Chr(13)).Replace("<", "@@^^@@@").Replace(">", "##^^###").Replace("&", " & ")
                                            vFreeform = NL2BR(vFreeform)
                                            testContent.Append(vFreeform.Replace("@@^^@@@", "&lt;").Replace("##^^###", "&gt;"))
                                        End If
                                    End If
                                    groupbycontent = groupbycontent & testContent.ToString
                                ' Formatted result: each detail row for this sample, count,
                                ' procedure and sub procedure contributes its scanned text, any
                                ' interpretation and any addenda. A closing div is written right
                                ' after the NIXString output.
                                Case "R"
                                    groupbycontent = groupbycontent + NIXString(Flag, "")
                                    groupbycontent = groupbycontent + "</div>"

                                    Dim vScandata As String = String.Empty
                                    FreeFormTable = objCLabresult.GetFormatedFormResult(FilteredLabResult(Counter).Item("BMC_SLNO"), FilteredLabResult(Counter).Item("BMC_CNT").ToString, FilteredLabResult(Counter).Item("pd_code").ToString, FilteredLabResult(Counter).Item("tsc_pdcodesub").ToString)



                                    testContent.Clear()
                                    testContent.Append("")

                                    If FreeFormTable.Rows.Count > 0 Then
                                        testContent.Append(Categorize(vPrevColl, vCurColl, FilteredLabResult(Counter).Item("PGC_DESC"), FilteredLabResult(Counter).Item("BMD_DATE"), FilteredLabResult(Counter).Item("PDC_PRINT")))


                                        testContent.Append("<div class='ReportHeader'>Result Verified:</div>" & IIf(IsDBNull(FilteredLabResult(Counter).Item("ResultVerifiedDate")), "", FilteredLabResult(Counter).Item("ResultVerifiedDate")) & "<br />")
                                        For Counter1 As Integer = 0 To FreeFormTable.Rows.Count - 1
                                            vScandata = String.Empty
                                            ' File-backed results are read from tsc_resultfilePATH
                                            ' joined to tsc_resultfilename with a backslash. A
                                            ' missing file gives empty text, and a null filename
                                            ' leaves the text empty without any file access.
                                            If FreeFormTable.Rows(Counter1).Item("tsc_resultinfile") = "Y" Then
                                                If Not IsDBNull(FreeFormTable.Rows(Counter1).Item("tsc_resultfilename")) Then
                                                    resPath = FreeFormTable.Rows(Counter1).Item("tsc_resultfilePATH") & "\" & FreeFormTable.Rows(Counter1).Item("tsc_resultfilename")
                                                    If IO.File.Exists(resPath) Then
                                                        vScandata = IO.File.ReadAllText(resPath)
                                                    Else
                                                        vScandata = ""
                                                    End If
                                                    ' InHtmlData Y selects GetLabResultHtml with True,
                                                    ' and anything else selects ConvertRtfToText; blank
                                                    ' text skips conversion in both cases.
                                                    If FreeFormTable.Rows(Counter1).Item("InHtmlData") = "Y" Then
                                                        If vScandata.Trim <> "" Then vScandata = GetLabResultHtml(vScandata, True)
                                                    Else
                                                        If vScandata.Trim <> "" Then vScandata = ConvertRtfToText(vScandata, True, True)
                                                    End If
                                                End If
                                            Else
                                                ' Database-backed results come from the Scandata
                                                ' column, with null treated as empty, and use the
                                                ' same conversion choice as file-backed ones.
                                                vScandata = IIf(IsDBNull(FreeFormTable.Rows(Counter1).Item("Scandata")), "", FreeFormTable.Rows(Counter1).Item("Scandata"))
                                                If FreeFormTable.Rows(Counter1).Item("InHtmlData") = "Y" Then
                                                    If vScandata.Trim <> "" Then vScandata = GetLabResultHtml(vScandata, True)
                                                Else
                                                    If vScandata.Trim <> "" Then vScandata = ConvertRtfToText(vScandata, True, True)
                                                End If
                                                ' An impression is appended after the scan text. It
                                                ' is appended as stored when the data is HTML, and
                                                ' otherwise converted and cut down to its style and
                                                ' body parts.
                                                If Not IsDBNull(FreeFormTable.Rows(Counter1).Item("impression")) Then
                                                    If FreeFormTable.Rows(Counter1).Item("InHtmlData") = "Y" Then
                                                        vScandata = vScandata + "<br/> Impression:" + FreeFormTable.Rows(Counter1).Item("impression").ToString()
                                                    Else

                                                        Dim vImpressionData As String = ""
                                                        If IsDBNull(FreeFormTable.Rows(Counter1).Item("impression")) Then
                                                            vImpressionData = ""
                                                        Else
                                                            vImpressionData = ConvertRtfToText(FreeFormTable.Rows(Counter1).Item("impression"), True, True)
                                                            ' Removing the comment markers keeps whatever they
                                                            ' enclosed in the output, including any style rules
                                                            ' inside them.
                                                            vImpressionData = vImpressionData.Replace("<!--", "")
                                                            vImpressionData = vImpressionData.Replace("-->", "")
                                                            Dim vstrstartimpression As String = ""
                                                            Dim vintstartimpression As Integer = 0
                                                            Dim vintendimpression As Integer = 0
                                                            Dim vintimpressLength As Integer = 0
                                                            Dim vCompareWord As String = "<body>"
                                                            ' Precondition: the converted impression must
                                                            ' contain <body>, </body>, a <style type opening and
                                                            ' </style>. A missing marker gives -1, and Substring
                                                            ' then throws. Example: <style
                                                            ' type='t'>p{}</style><body>Hi</body> yields a body
                                                            ' part of a space followed by Hi, since <body> is
                                                            ' replaced with a space, and a style part of <style
                                                            ' type='t'>p{}.
                                                            vintstartimpression = vImpressionData.IndexOf(vCompareWord)
                                                            vintendimpression = vImpressionData.LastIndexOf("</body>")

                                                            vintimpressLength = vintendimpression - vintstartimpression
                                                            vstrstartimpression = vImpressionData.Substring(vintstartimpression, vintimpressLength)
                                                            vstrstartimpression = vstrstartimpression.Replace(vCompareWord, " ")

                                                            vCompareWord = "<style type"
                                                            vintstartimpression = vImpressionData.IndexOf(vCompareWord)
                                                            vintendimpression = vImpressionData.LastIndexOf("</style>")

                                                            vintimpressLength = vintendimpression - vintstartimpression
                                                            Dim vstrstartimpressionStyle As String = ""
                                                            vstrstartimpressionStyle = vImpressionData.Substring(vintstartimpression, vintimpressLength)

                                                            ' Reassembles style and body, adding back the
                                                            ' </style> that the substring excluded; the example
                                                            ' above becomes <style type='t'>p{}</style> Hi.
                                                            vImpressionData = vstrstartimpressionStyle + "</style>" + vstrstartimpression


                                                            vScandata = vScandata & "<br/> & Impression:" & vImpressionData
                                                        End If
                                                    End If
                                                End If

                                                ' NL2BR runs only on database-backed text.
                                                ' File-backed text is appended exactly as the
                                                ' conversion returned it.
                                                vScandata = NL2BR(vScandata)

                                            End If

                                            Dim objCLabresult1 As New Cylaza.Sysatro.CAS.Domain.LabResultBLL()
                                            Dim dInterPretation1 As DataTable
                                            ' The interpretation for each detail row uses that
                                            ' row's own sample, count and procedure with a final N
                                            ' flag, unlike the P flag used for histopathology. It
                                            ' is passed through GetLabResultHtml with False.
                                            dInterPretation1 = objCLabresult1.GetInterPretation(FreeFormTable.Rows(Counter1).Item("bmc_slno"), FreeFormTable.Rows(Counter1).Item("bmc_cnt"), FreeFormTable.Rows(Counter1).Item("pd_code"), FreeFormTable.Rows(Counter1).Item("pd_code"), "N", "Y", "N")
                                            If Not dInterPretation1 Is Nothing AndAlso dInterPretation1.Rows.Count > 0 AndAlso Not IsDBNull(dInterPretation1.Rows(0)("interepretation")) Then
                                                vScandata = vScandata & "<br/> " & GetLabResultHtml(dInterPretation1.Rows(0).Item("interepretation").ToString(), False) & "<br/> "
                                            End If




                                            ' Addenda are appended after the interpretation with a
                                            ' plain label, one entry per line, using the same
                                            ' lookup and EMR source flag as the histopathology
                                            ' branch.
                                            If FreeFormTable.Rows(Counter1).Item("Tsc_Addendumentered") <> "N" Then
                                                vScandata = vScandata & "<br/> Addendum:"
                                                Dim dtblAddendum As DataTable = objCLabresult.GetAddendumResultEntry(FreeFormTable.Rows(Counter1).Item("bmc_slno"), FreeFormTable.Rows(Counter1).Item("bmc_cnt"), FreeFormTable.Rows(Counter1).Item("pd_code"), FreeFormTable.Rows(Counter1).Item("tsc_pdcodesub"), "EMR")
                                                For cnt As Integer = 0 To dtblAddendum.Rows.Count - 1
                                                    vScandata = vScandata & dtblAddendum.Rows(cnt).Item("Aec_Data") & "<br />"

                                                Next
                                            End If

                                            ' Each detail row's text, interpretation and addenda
                                            ' go into the buffer in turn, so several formatted
                                            ' results for one procedure print one after another.
                                            testContent.Append(vScandata)
                                        Next
                                    End If
                                    groupbycontent = groupbycontent & testContent.ToString
                                ' Stool report: one header row and one value row, both taken from
                                ' the first detail row only.
                                Case "S"
                                    groupbycontent = groupbycontent + NIXString(Flag, "")
                                    Dim vStool As String = String.Empty

                                    FreeFormTable = objCLabresult.GetStoolTestResult(FilteredLabResult(Counter).Item("BMC_SLNO"), FilteredLabResult(Counter).Item("BMC_CNT").ToString)

                                    testContent.Clear()
                                    testContent.Append("")

                                    If FreeFormTable.Rows.Count > 0 Then
                                        testContent.Append(Categorize(vPrevColl, vCurColl, FilteredLabResult(Counter).Item("PGC_DESC"), FilteredLabResult(Counter).Item("BMD_DATE"), FilteredLabResult(Counter).Item("PDC_PRINT")))
                                        testContent.Append("<div class='ReportHeader'>Result Verified:</div>" & IIf(IsDBNull(FilteredLabResult(Counter).Item("ResultVerifiedDate")), "", FilteredLabResult(Counter).Item("ResultVerifiedDate")) & "<br />")
                                        vStool = vStool & " <table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"
                                        vStool = vStool & "   <tr>"
                                        vStool = vStool & "   <td width='14%' class='TableHead'>PusCells</td>"
                                        vStool = vStool & "   <td width='14%' class='TableHead'>RBC</td>"
                                        vStool = vStool & "   <td width='14%' class='TableHead'>OVA</td>"
                                        vStool = vStool & "   <td width='14%' class='TableHead'>Cyst</td>"
                                        vStool = vStool & "   <td width='14%' class='TableHead'>Truphozoite</td>"
                                        vStool = vStool & "   <td width='14%' class='TableHead'>Others</td>"
                                        vStool = vStool & "   <td class='TableHead'>OccultBlood</td>"
                                        vStool = vStool & "   </tr>"
                                        vStool = vStool & "   <tr>"
                                        vStool = vStool & "   <td width='14%' class='TableData'>" & FreeFormTable.Rows(0).Item("SRC_PUS") & "</td>"
                                        vStool = vStool & "   <td width='14%' class='TableData'>" & FreeFormTable.Rows(0).Item("SRC_RBC") & "</td>"
                                        vStool = vStool & "   <td width='14%' class='TableData'>" & FreeFormTable.Rows(0).Item("SRC_OVA") & "</td>"
                                        vStool = vStool & "   <td width='14%' class='TableData'>" & FreeFormTable.Rows(0).Item("SRC_CYST") & "</td>"
                                        vStool = vStool & "   <td width='14%' class='TableData'>" & FreeFormTable.Rows(0).Item("SRC_TRUPO") & "</td>"
                                        vStool = vStool & "   <td width='14%' class='TableData'>" & FreeFormTable.Rows(0).Item("SRC_OTHERS") & "</td>"
                                        vStool = vStool & "   <td class='TableData'>" & FreeFormTable.Rows(0).Item("SRC_OCCULT") & "</td>"
                                        vStool = vStool & "   </tr></tbody>"
                                        vStool = vStool & "</Table>"
                                        testContent.Append(vStool)

                                    End If
                                    groupbycontent = groupbycontent & testContent.ToString
                                ' Type Y writes only the NIXString output and no report body.
                                Case "Y"
                                    groupbycontent = groupbycontent + NIXString(Flag, "")
                                ' Semen analysis: every value comes from the first detail row. The
                                ' layout is physical fields, then a first-hour and second-hour
                                ' motility table, then a morphology table, then a general
                                ' microscopic table.
                                Case "E"
                                    'semen analysis report starts here
                                    groupbycontent = groupbycontent + NIXString(Flag, "")
                                    Dim vSemen As String = String.Empty

                                    FreeFormTable = objCLabresult.GetSemenAnalysis(FilteredLabResult(Counter).Item("BMC_SLNO"), FilteredLabResult(Counter).Item("BMC_CNT").ToString)

                                    testContent.Clear()
                                    testContent.Append("")

                                    If FreeFormTable.Rows.Count > 0 Then
                                        testContent.Append(Categorize(vPrevColl, vCurColl, FilteredLabResult(Counter).Item("PGC_DESC"), FilteredLabResult(Counter).Item("BMD_DATE"), FilteredLabResult(Counter).Item("PDC_PRINT")))
                                        testContent.Append("<div class='ReportHeader'>Result Verified:</div>" & IIf(IsDBNull(FilteredLabResult(Counter).Item("ResultVerifiedDate")), "", FilteredLabResult(Counter).Item("ResultVerifiedDate")) & "<br />")

                                        testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>Physical Examination</b></h4>")
                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Colour:</div><div style='font-size:13px;padding: 3px;'>" & FreeFormTable.Rows(0).Item("COLOUR") & "</div><br />")

                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Volume:</div><div style='font-size:13px;padding: 3px;'>" & FreeFormTable.Rows(0).Item("VOLUME") & "</div><br />")
                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Reaction:</div><div style='font-size:13px;padding: 3px;'>" & FreeFormTable.Rows(0).Item("REACTION") & "</div><br />")
                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Odour:</div><div style='font-size:13px;padding: 3px;'>" & FreeFormTable.Rows(0).Item("ODOUR") & "</div><br />")
                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Liquifaction:</div><div style='font-size:13px;padding: 3px;'>" & FreeFormTable.Rows(0).Item("LIQUIFICATION") & "</div><br />")

                                        testContent.Append("<div class='ReportHeader'style='font-size:15px;'>Viscosity:</div><div style='font-size:13px;padding: 3px;'>" & FreeFormTable.Rows(0).Item("VISCOSITY") & "</div><br />")

                                        testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>Microscopic Examination</b></h4>")
                                        vSemen = vSemen & " <table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"
                                        vSemen = vSemen & "   <tr>"
                                        vSemen = vSemen & "   <td width='20%' class='TableHead' ></td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableHead' align='right'>First Hr.</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableHead'align='right'>Second Hr.</td>"
                                        vSemen = vSemen & "   </tr>"
                                        vSemen = vSemen
                                        vSemen = vSemen & "   <tr>"

                                        vSemen = vSemen & "   <td width='20%' class='TableData'  >Actively Motile</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("ACT_MOTLE_FIRST") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("ACT_MOTLE_SECOND") & "</td>"
                                        vSemen = vSemen & "   </tr><tr>"
                                        vSemen = vSemen & "   <td width='20%' class='TableData'  >Sluggishly Motile</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("SLUG_MOTLE_FIRST") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("SLUG_MOTLE_SECOND") & "</td>"
                                        vSemen = vSemen & "   </tr><tr>"
                                        vSemen = vSemen & "   <td width='20%' class='TableData'  >Non-Motile</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("NON_MOTLE_FIRST") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("NON_MOTLE_SECOND") & "</td>"
                                        vSemen = vSemen & "   </tr></tbody>"
                                        vSemen = vSemen & "</table>"
                                        testContent.Append(vSemen)
                                        vSemen = ""
                                        ' In the morphology table, the first five items put their
                                        ' value in the last column and the rest put it in the
                                        ' middle column, leaving the other cell empty.
                                        testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>Sperm Morphology</b></h4>")
                                        vSemen = vSemen & " <table class='TableData  TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"
                                        vSemen = vSemen & "   <tr>"
                                        vSemen = vSemen & "   <td width='20%' class='TableHead' >Sperm Morphology</td>"
                                        vSemen = vSemen & "   <td width='50%' class='TableHead' colspan='2' align='right'>Referencial Range</td>"
                                        vSemen = vSemen & "   </tr>"
                                        vSemen = vSemen
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Normal Forms</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("NORMAL_FORMS") & "</td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Oval</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("SAC_OVAL").ToString & "</td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Round</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("SAC_ROUND").ToString & "</td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Abnormal Forms</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("ABNORMAL_FORMS") & "</td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Double</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("SAC_DOUBLE").ToString & "</td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Giant Head</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("GIANT_HEAD") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Tapering</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("SAC_TAPERING").ToString & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Micro Head</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("MICRO_HEAD") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Double Head</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("DOUBLE_HEAD") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Rudimentary</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("SAC_RUDIMENTARY").ToString & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Long Neck</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("LONG_NECK") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Long & Bifid Tail</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("LONG_BIFID_TAIL") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td>"
                                        vSemen = vSemen & "   </tr></tbody>"
                                        vSemen = vSemen & "</table>"
                                        testContent.Append(vSemen)
                                        testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>General Microscopic Examination</b></h4>")
                                        vSemen = ""
                                        vSemen = vSemen & " <table class='TableData  TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"
                                        vSemen = vSemen
                                        vSemen = vSemen & "   <tr>"
                                        vSemen = vSemen & "   <td width='20%' class='TableData'  >Pus Cells</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("PUS_CELLS") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("PUC_CELLS_UNIT") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("PUC_CELLS_NORMAL") & "</td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData' >RBCs</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("RBCS") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("RBCS_UNIT") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("RBCS_NORMAL") & "</td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Parasites</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("PARASITES") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("PARASITES_UNIT") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("PARASITES_NORMAL") & "</td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Epithelial Cells</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("EPITH_CELLS") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("EPITH_CELLS_UNIT") & "</td>"
                                        ' The normal-range cells for epithelial cells and both
                                        ' sperm counts are escaped for < and >, so a stored value
                                        ' such as <5 shows literally instead of being read as
                                        ' markup.
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("EPITH_CELLS_NORMAL").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Immature Cells</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("IMMATURE_CELLS") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Approx. Sperm Count</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("APPROX_SPERM") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("APRX_SPERM_UNIT") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("APRX_SPERM_NORMAL").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData'  >Absolute Sperm Count</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("ABS_SPERM_COUNT") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("ABS_SPERM_UNIT") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("ABS_SPERM_NORMAL").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td></tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData' >Fructose Estimation</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("FRUCT_ESTIMATION") & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("FRUCT_ESTIMATION_NORMAL") & "</td>"
                                        vSemen = vSemen & "   </tr>"
                                        vSemen = vSemen & "   <tr><td width='20%' class='TableData' >Sperm Agglutination</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("SAC_SPERMAUG").ToString & "</td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' ></td>"
                                        vSemen = vSemen & "   <td width='25%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("SAC_SPERMAUGNORMAL").ToString & "</td>"
                                        vSemen = vSemen & "   </tr></tbody>"
                                        vSemen = vSemen & "</table>"
                                        testContent.Append(vSemen)
                                    End If
                                    groupbycontent = groupbycontent & testContent.ToString
                                ' Urine microscopy: one value row of six measurements plus
                                ' remarks, taken from the first detail row.
                                Case "U"
                                    groupbycontent = groupbycontent + NIXString(Flag, "")
                                    Dim vUrineMicro As String = String.Empty

                                    FreeFormTable = objCLabresult.GetUrineMicroResult(FilteredLabResult(Counter).Item("BMC_SLNO"), FilteredLabResult(Counter).Item("BMC_CNT").ToString)

                                    testContent.Clear()
                                    testContent.Append("")

                                    If FreeFormTable.Rows.Count > 0 Then
                                        testContent.Append(Categorize(vPrevColl, vCurColl, FilteredLabResult(Counter).Item("PGC_DESC"), FilteredLabResult(Counter).Item("BMD_DATE"), FilteredLabResult(Counter).Item("PDC_PRINT")))
                                        testContent.Append("<div class='ReportHeader'>Result Verified:</div>" & IIf(IsDBNull(FilteredLabResult(Counter).Item("ResultVerifiedDate")), "", FilteredLabResult(Counter).Item("ResultVerifiedDate")) & "<br />")
                                        vUrineMicro = vUrineMicro & " <table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"
                                        vUrineMicro = vUrineMicro & "   <tr>"
                                        vUrineMicro = vUrineMicro & "   <td width='15%' class='TableHead' align='right'>Pus Cells</td>"
                                        vUrineMicro = vUrineMicro & "   <td width='15%' class='TableHead'align='right'>RBC</td>"
                                        vUrineMicro = vUrineMicro & "   <td width='15%' class='TableHead'align='right'>Epith</td>"
                                        vUrineMicro = vUrineMicro & "   <td width='15%' class='TableHead'align='right'>Crystal</td>"
                                        vUrineMicro = vUrineMicro & "   <td width='15%' class='TableHead'align='right'>Cast</td>"
                                        vUrineMicro = vUrineMicro & "   <td width='15%' class='TableHead'align='right'>Parasite</td>"
                                        vUrineMicro = vUrineMicro & "   <td  class='TableHead'>Remarks</td>"
                                        vUrineMicro = vUrineMicro & "   </tr>"
                                        vUrineMicro = vUrineMicro & "   <tr>"
                                        vUrineMicro = vUrineMicro & "   <td width='15%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("URC_PUS") & "</td>"
                                        vUrineMicro = vUrineMicro & "   <td width='15%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("URC_RBC") & "</td>"
                                        vUrineMicro = vUrineMicro & "   <td width='15%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("URC_EPITH") & "</td>"
                                        vUrineMicro = vUrineMicro & "   <td width='15%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("URC_CRYSTAL") & "</td>"
                                        vUrineMicro = vUrineMicro & "   <td width='15%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("URC_CAST") & "</td>"
                                        vUrineMicro = vUrineMicro & "   <td width='15%' class='TableData' align='right' >" & FreeFormTable.Rows(0).Item("URC_PARASITE") & "</td>"
                                        vUrineMicro = vUrineMicro & "   <td  class='TableData'>" & FreeFormTable.Rows(0).Item("remarks") & "</td>"
                                        vUrineMicro = vUrineMicro & "   </tr></tbody>"
                                        vUrineMicro = vUrineMicro & "</Table>"


                                        testContent.Append(vUrineMicro)
                                    End If
                                    groupbycontent = groupbycontent & testContent.ToString
                                ' Cytology: builds a template with [TestName] and [LabresultData]
                                ' placeholders and hands it to DrawCytologyTest with the sample
                                ' number, count and procedure. The returned markup goes straight
                                ' into groupbycontent without using testContent.
                                Case "T"
                                    groupbycontent = groupbycontent + NIXString(Flag, "")
                                    Dim tblcytology As String = String.Empty
                                    Dim strPdCodeSub As String = ""
                                    Dim StrCnt As String = ""
                                    Dim strLabResult As String = ""
                                    tblcytology = tblcytology & " <table class=' FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"
                                    tblcytology = tblcytology & "   <tr>"
                                    tblcytology = tblcytology & "   <td  class='TableHead' >[TestName]</td>"
                                    tblcytology = tblcytology & "   </tr>"
                                    tblcytology = tblcytology & "   <tr><td>Result Verified:</div>" & IIf(IsDBNull(FilteredLabResult(Counter).Item("ResultVerifiedDate")), "", FilteredLabResult(Counter).Item("ResultVerifiedDate")) & "</td></tr>"

                                    tblcytology = tblcytology & "   <tr>"
                                    tblcytology = tblcytology & "   <td  class=''  > [LabresultData] </td>"
                                    tblcytology = tblcytology & "   </tr></tbody>"
                                    tblcytology = tblcytology & "</table>"
                                    ' Code and count are quoted and given a trailing comma, which
                                    ' is then trimmed, giving single quoted values such as 'ABC'
                                    ' and '3'.
                                    strPdCodeSub = "'" + FilteredLabResult(Counter).Item("PD_CODE").ToString() + "',"
                                    StrCnt = "'" & FilteredLabResult(Counter).Item("BMC_CNT") & "',"
                                    Dim trimChar As Char() = New Char(0) {","c}
                                    strPdCodeSub = strPdCodeSub.TrimEnd(trimChar)
                                    StrCnt = StrCnt.TrimEnd(trimChar)
                                    groupbycontent = groupbycontent + objCLabresult.DrawCytologyTest(FilteredLabResult(Counter).Item("BMC_SLNO"), StrCnt, strPdCodeSub, tblcytology)
                            End Select

                            ' After rendering, the grouping key is recomputed from the row so the
                            ' next row can detect a change; it matches the vCurColl computed
                            ' above.
                            If Request("ViewType") = "G" Then
                                vPrevColl = FilteredLabResult(Counter).Item("PG_CODE")
                            ElseIf Request("ViewType") = "P" Then
                                vPrevColl = FilteredLabResult(Counter).Item("PD_CODE")
                            ElseIf Request("ViewType") = "D" Then
                                vPrevColl = objGen.GetDateString(FilteredLabResult(Counter).Item("BMD_COLL"), "dd/MM/yyyy")
                            End If

                            ' These updates run only for rendered report types, including
                            ' Other-mode I/N/X rows that wrote nothing, so such rows still count
                            ' as the previous procedure and type.
                            vInvestigation = vItemnameLink
                            vPrevRepType = FilteredLabResult(Counter).Item("PDC_REPTYPE").ToString
                    End Select
                Next
            End If
        End If
        ' A trailing NIXString call ends the markup, using the final Flag and the report type of
        ' the last rendered row; the type is empty if no row was rendered.
        groupbycontent = groupbycontent + NIXString(Flag, vTestitemCode)

        ' A legend explaining the P badge and the restricted-result icon is added once, only when
        ' at least one row was provisional.
        If ShowLegend = True Then
            groupbycontent = groupbycontent + "<div id='DivLegend' style='text-align:Left;color: black;background-color: white;padding: 5px;float: left; '>"
            groupbycontent = groupbycontent + "<span style='display:inline-block;width:138px;background-color:rgb(215, 235, 250);padding: 4px 4px 6px 5px;border-left: 8px solid rgb(153, 198, 231);"
            groupbycontent = groupbycontent + "border-bottom-left-radius: 10px;border-right: 8px solid rgb(153, 198, 231);border-top-right-radius: 10px;'><span class='Provisional' title='Provisional Result'>P</span>- Provisional Result"
            groupbycontent = groupbycontent + "</span>"
            groupbycontent = groupbycontent + "<span style='display:inline-block;width:134px;padding: 1px 4px 6px 5px;;border-left: 8px solid rgb(153, 198, 231);border-bottom-left-radius: 10px;border-bottom: 1px solid rgb(153, 198, 231);"
            groupbycontent = groupbycontent + "border-top: 1px solid rgb(153, 198, 231);border-right: 1px solid rgb(153, 198, 231);border-right: 8px solid rgb(153, 198, 231);border-top-right-radius: 10px;'><img src='../img/hidden.png' alt='' />- Restricted Result"
            groupbycontent = groupbycontent + "</span>"
            groupbycontent = groupbycontent + "</div><br /><br /><br />"
        End If

        ' Returns the concatenated markup for the page to place in its output.
        Return groupbycontent

    End Function
#End Region

End Class
