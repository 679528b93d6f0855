Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports SautinSoft
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns the report markup as one string. When both dates are present but one of them fails
    ''' to parse as dd/MM/yyyy, Exit Function leaves the String result uninitialised, so the
    ''' function returns Nothing rather than an empty string. When the dates are blank or no rows
    ''' are loaded, the rendering loop is skipped and only the trailing NIXString output is
    ''' returned, because checkrp stays False and no legend is added.
    ''' </summary>
    Private Function _LoadLabResultNew() As String
        Dim BLL As New LabResultBLL
        Dim html, HtmlAfter As String
        Dim PGroup As String = ""
        ' dtResult starts as an empty table. When Fdate or Tdate is missing, the Rows.Count check
        ' further down is false and the whole rendering section is skipped without any error.
        Dim dtResult, dtNorm, dtHistopathology, dtMicrobio, dtGTTResult, dtFreeFormResult As New DataTable
        Dim dtMultiResult As New DataTable
        Dim dtDCC As New DataTable
        ' This helper's GetDateString formats the picker dates, the group headings, the P-view row
        ' dates, the histopathology dates and the GTT sample date. The G-view row timestamp and
        ' the GTT time use DateTime.ToString with the invariant culture instead.
        Dim objGenFunction As New GenFunction

        Dim HosBLL As New HospitalBLL
        Dim DTHOS As New DataTable
        Dim MoreResulthtml As String = ""
        Dim FootNote As String = ""
        Dim PrevPage As String = ""
        Dim PrevSlNo As String = ""
        Dim PrevGroup As String = ""
        Dim PrevItem As String = ""
        Dim RedirectPage As String = ""
        Dim FromDate As Date
        Dim CGN As String = ""
        Dim Specimen As String = ""
        Dim DRTest As DataRow()
        Dim DRNor() As DataRow
        Dim DRResultHide() As DataRow
        Dim NewP As Integer = 1
        ' grpby counts the I/N/X rows handled outside Other mode and is passed to every NIXString
        ' call. Starting at 0 makes the first such row open a table with a header even when its
        ' procedure code equals PrevSlNo.
        Dim grpby As Integer = 0
        ' Used only to parse the two request dates in dd/MM/yyyy form.
        Dim con As New ClassDbFunctions
        Dim groupbycontent As String = ""
        ' PrevViewtype, PrevGroup and PrevSlNo hold the report type, group key and procedure code
        ' of the last row that reached the end of the loop body. Rows skipped by the report-type
        ' whitelist never update them.
        Dim PrevViewtype As String = ""
        ' One StringBuilder is shared by all detail branches; each branch clears it before
        ' building its own block.
        Dim testContent As New StringBuilder
        ' Set to True when any provisional row is seen and never cleared. It decides whether the
        ' legend is appended after the loop.
        Dim checkrp As Boolean = False
        ' VdtNorNull gates group headings, item headings and the header row of the results table.
        ' It is recomputed when the group key changes and in the Other re-entry case; otherwise it
        ' keeps the value from the previous row, and every rendered I/N/X row sets it back to
        ' True.
        Dim VdtNorNull As Boolean = False
        Dim FromdateNewj, todateNew As Date
        Dim FooterN As String
        Dim vpdcode As String = ""
        Dim vbmcslno As String = ""
        Dim PrevCount_styleBold As String = ""
        Dim objSettingsBLL As New SettingsBLL
        Dim objDoctorSettingsDto As New Cylaza.Sysatro.CAS.Core.DoctorSettingsDto()
        Dim dtGroupCaption As DataTable = New DataTable()
        Dim dtResultCaption As DataTable = New DataTable()
        Dim dtSetSettings As New DataTable
        ' Both dates must be non-empty for any rows to load. If either is blank, the function
        ' continues with the empty dtResult. If both are present but either does not parse, the
        ' function exits at once with no markup.
        If Request("Fdate") <> "" And Request("Tdate") <> "" Then
            If con.ConvertToDate(Request("Fdate"), FromdateNewj, "dd/MM/yyyy") = True Then
                If con.ConvertToDate(Request("Tdate"), todateNew, "dd/MM/yyyy") = True Then
                    ' Loads every result row for the patient and date range, filtered by the
                    ' requesting doctor code; the other arguments are fixed blanks and zeros. All
                    ' later selection, grouping and hiding decisions work on this one table.
                    dtResult = BLL.GetLabResults(Request("PT_NO"), FromdateNewj, todateNew, "", "", "", "", Request("DoCode"), "N", 0, "", 0, "")

                    If Request("pdcode") <> "" Then

                        ' pdcode and Bmcslno arrive as comma-separated lists. Doubling single
                        ' quotes and turning each comma into ',' lets a list drop into a DataTable
                        ' IN clause: for example A1,B2 becomes A1','B2, which gives the filter
                        ' pd_code in ('A1','B2').
                        vpdcode = Request("pdcode").Replace("'", "''").Replace(",", "','")
                        vbmcslno = Request("Bmcslno").Replace("'", "''").Replace(",", "','")

                        ' Keeps only rows whose procedure code is in one picked list and whose
                        ' sample number is in the other. The two lists are tested independently,
                        ' so a row passes whenever both of its values appear somewhere in their
                        ' lists, not only as a pair picked together.
                        Dim drPick() As DataRow = dtResult.Select("pd_code in ('" & vpdcode & "') and bmc_slno in ('" & vbmcslno & "')", "")
                        ' When nothing matches, Clone returns an empty table with the same
                        ' columns. Later Select calls that name columns therefore still parse, and
                        ' the report body simply stays empty.
                        dtResult = If(drPick.Length > 0, drPick.CopyToDataTable, dtResult.Clone())
                    End If
                    ' The sort order drives the layout. Rows with the same group key must be
                    ' adjacent, because the PrevGroup comparison prints a heading each time the
                    ' key changes. G and P sort by group order and group name first; D sorts by
                    ' group order or by collection date. Any other ViewType leaves DRTest as
                    ' Nothing and renders no results.
                    If Request("ViewType") = "G" Then
                        DRTest = dtResult.Select("", "PGN_ORDER, PGC_DESC, PDN_ORDER, PD_CODE, TGN_NO, PDC_DESC", DataViewRowState.CurrentRows)
                    ElseIf Request("ViewType") = "P" Then
                        DRTest = dtResult.Select("", "PGN_ORDER, PGC_DESC,PG_CODE,PDN_ORDER,PD_CODE,TGN_NO,PDC_DESC", DataViewRowState.CurrentRows)
                    ElseIf Request("ViewType") = "D" Then
                        ' With Order=1 the date view does not sort by collection date, so rows
                        ' from different days can interleave and the same date heading can then
                        ' appear more than once. Without it, the newest collection comes first and
                        ' each day forms one run.
                        If Request("Order") = "1" Then
                            DRTest = dtResult.Select("", "PGN_ORDER ASC,PGC_DESC ASC,PDN_ORDER ASC,PD_CODE ASC, TGN_NO ASC ", DataViewRowState.CurrentRows)
                        Else
                            DRTest = dtResult.Select("", "BMD_COLL Desc,PGN_ORDER,PGC_DESC,PDN_ORDER,PD_CODE,TGN_NO ", DataViewRowState.CurrentRows)
                        End If

                    End If
                Else
                    Exit Function
                End If
            Else
                Exit Function
            End If
        End If
        'Select the test
        If dtResult.Rows.Count > 0 Then
            html = ""
            html = html & "<div class='SubText' style='background-color: rgb(133, 152, 161);'>Select Procedure for Print</div><input type='checkbox' checked=checked id='chkSelectAll' style='margin-left: 100px;top: -9px;'/><label for='chkSelectAll' style='padding: 5px;' >Select All</label>"
            html = html & "<div id='PDCTable' class='InnTable' style='height: 230px;overflow: auto;box-shadow: 1px 1px 4px 0px rgb(107, 102, 102);'>"
            html = html & "<table id='tblprint' class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>"
            html = html & "<tr>"
            html = html & "<td class='TableHead'>Select</td>"
            html = html & "<td class='TableHead'>Sl#</td>"
            html = html & "<td class='TableHead'>Collected Date</td>"
            html = html & "<td class='TableHead'>Procedure</td>"
            html = html & "</tr>"
            ' SlnOrder numbers only the rows actually listed, so in Other mode the excluded I, N
            ' and X rows leave no gaps in the numbering.
            Dim SlnOrder As Integer = 1
            For Each dr As DataRow In dtResult.Select("", "BMD_COLL Desc,PGN_ORDER,PDN_ORDER,PDC_REPTYPE ", DataViewRowState.CurrentRows)
                ' Type=Other leaves report types I, N and X out of the picker, just as the main
                ' loop leaves them out of the report body in that mode.
                If Request("Type") = "Other" Then
                    If dr("PDC_REPTYPE") <> "I" And dr("PDC_REPTYPE") <> "N" And dr("PDC_REPTYPE") <> "X" Then
                        html = html & "<tr>"
                        html = html & "<td style='width:1%' data-pdcode=" & dr("pd_code") & " data-Bmcslno=" & dr("bmc_slno") & "><input type='checkbox' checked=checked id='chk" & dr("pdc_desc") & "' /></td>"
                        html = html & "<td style='width:1%'>" & SlnOrder & "</td>"
                        html = html & "<td style='width:30%'>" & objGenFunction.GetDateString(dr("bmd_COLL"), "dd/MM/yyyy hh:mm tt") & "</td>"
                        html = html & "<td>" & dr("pdc_desc") & "</td>"
                        html = html & "</tr>"
                        SlnOrder += 1
                    End If
                Else
                    html = html & "<tr>"
                    html = html & "<td style='width:1%' data-pdcode=" & dr("pd_code") & " data-Bmcslno=" & dr("bmc_slno") & "><input type='checkbox' checked=checked id='chk" & dr("pdc_desc") & "' /></td>"
                    html = html & "<td style='width:1%'>" & SlnOrder & "</td>"
                    html = html & "<td style='width:30%'>" & objGenFunction.GetDateString(dr("bmd_COLL"), "dd/MM/yyyy hh:mm tt") & "</td>"
                    html = html & "<td>" & dr("pdc_desc") & "</td>"
                    html = html & "</tr>"
                    SlnOrder += 1
                End If
            Next
            html = html & "</table></div>"

            ' DRTest is Nothing when ViewType is not G, P or D, and then no report rows are
            ' produced.
            If DRTest IsNot Nothing Then
                For j As Integer = 0 To DRTest.Length - 1
                    ' A TSC_CHECKED value of P marks a provisional result. PrevPage becomes a P
                    ' badge that prefixes the result cell, and PrevCount_styleBold adds the
                    ' provisional class to the row tag. Both are reset on each non-provisional
                    ' row, so the marking never carries over to the next row.
                    If DRTest(j).Item("TSC_CHECKED") = "P" Then
                        PrevPage = "<span class='Provisional' title='Provisional Result'>P</span>"
                        PrevCount_styleBold = "class='ProvisionalColor' title='Provisional Result' "
                        checkrp = True
                    Else
                        PrevPage = ""
                        PrevCount_styleBold = ""
                    End If
                    ' Acts as a whitelist of the report types handled below. The empty Case
                    ' branches fall through to the rendering code, while any other type hits
                    ' Continue For before the group state is updated.
                    Select Case DRTest(j).Item("PDC_REPTYPE").ToString

                        Case "I", "N", "X"
                        Case "H"
                        Case "J"
                        Case "K"
                        Case "M"
                        Case "C"
                        Case "G"
                        Case "D"
                        Case "P"
                        Case "L"
                        Case "F"
                        Case "R"
                        Case "S"
                        Case "Y"
                        Case "E"
                        Case "U"
                        Case Else
                            Continue For
                    End Select

                    ' CGN holds the row's procedure code and is compared with PrevSlNo to decide
                    ' when a new item heading or a new results table starts.
                    CGN = CStr(DRTest(j).Item("PD_CODE"))
                    ' PGroup is the grouping key: the procedure group code for G, the procedure
                    ' code for P, and the collection day as dd/MM/yyyy for D. For example, rows
                    ' collected at 09:00 and 17:30 on the same day share one D heading.
                    If Request("ViewType") = "G" Then
                        PGroup = CStr(DRTest(j).Item("PG_CODE"))
                    ElseIf Request("ViewType") = "P" Then
                        PGroup = CStr(DRTest(j).Item("PD_CODE"))
                    ElseIf Request("ViewType") = "D" Then
                        PGroup = objGenFunction.GetDateString(DRTest(j).Item("BMD_coll"), "dd/MM/yyyy")
                    End If
                    ' Specimen holds the row's report type code, not a specimen description; it is
                    ' saved as PrevViewtype at the end of the iteration.
                    Specimen = DRTest(j).Item("PDC_REPTYPE").ToString
                    ' A new group key first emits NIXString output with the new report type, then
                    ' works out whether to print a group heading.
                    If PrevGroup <> PGroup Then
                        groupbycontent = groupbycontent & NIXString(grpby, Specimen)
                        ' With Module=WE, when the group has type N rows hidden by other doctors,
                        ' the heading is printed only if the group also has visible type N rows
                        ' from another doctor. Otherwise, or outside WE, the heading is printed.
                        ' Quotes in the doctor code and group description are doubled so the
                        ' filter expression parses.
                        If dtResult.Select("TSC_RESULTHIDE='Y' and do_code<>'" & Replace(Request("docode"), "'", "''") & "' and PDC_REPTYPE='N' and PGC_DESC='" & DRTest(j).Item("PGC_DESC").ToString.Replace("'", "''") & "'", "", DataViewRowState.CurrentRows).Length > 0 And Request("Module") = "WE" Then
                            DRResultHide = dtResult.Select("TSC_RESULTHIDE='N' and do_code<>'" & Replace(Request("docode"), "'", "''") & "' and PDC_REPTYPE='N' and PGC_DESC='" & DRTest(j).Item("PGC_DESC").ToString.Replace("'", "''") & "'", "", DataViewRowState.CurrentRows)
                            If DRResultHide.Length > 0 Then
                                VdtNorNull = True
                            Else
                                VdtNorNull = False
                            End If
                        Else
                            VdtNorNull = True
                        End If

                        If VdtNorNull = True Then
                            ' In Other mode an I, N or X row gets no group heading, because those
                            ' types are not rendered in that mode.
                            If Request("Type") = "Other" And
                                (Specimen = "I" Or Specimen = "N" Or Specimen = "X") Then

                            Else
                                ' G and P headings show the group description, while D headings
                                ' show the collection day as dd/MM/yyyy.
                                If Request("ViewType") = "G" Then

                                    groupbycontent = groupbycontent & "<div id='DivGroup' class='SubText' >" &
                                    DRTest(j).Item("PGC_DESC").ToString & "</div><br/>"
                                ElseIf Request("ViewType") = "P" Then
                                    groupbycontent = groupbycontent & "<div  id='DivGroup' class='SubText' >" &
                                    DRTest(j).Item("PGC_DESC").ToString & "</div><br/>"
                                ElseIf Request("ViewType") = "D" Then
                                    groupbycontent = groupbycontent & "<div  id='DivGroup' class='SubText'>" &
                                     objGenFunction.GetDateString(DRTest(j).Item("BMD_COLL"), "dd/MM/yyyy") & "</div><br/>"
                                End If
                            End If
                        End If

                    ElseIf PrevGroup = PGroup _
                       AndAlso Request("Type") = "Other" _
                       AndAlso ((PrevViewtype = "I" Or PrevViewtype = "N" Or PrevViewtype = "X") _
                       And Not Specimen = PrevViewtype) Then
                        groupbycontent = groupbycontent & NIXString(grpby, "")
                        ' Same WE visibility test as at the group-change step, so the delayed
                        ' heading follows the same hiding rules.
                        If dtResult.Select("TSC_RESULTHIDE='Y' and do_code<>'" & Replace(Request("docode"), "'", "''") & "' and PDC_REPTYPE='N' and PGC_DESC='" & DRTest(j).Item("PGC_DESC").ToString.Replace("'", "''") & "'", "", DataViewRowState.CurrentRows).Length > 0 And Request("Module") = "WE" Then
                            DRResultHide = dtResult.Select("TSC_RESULTHIDE='N' and do_code<>'" & Replace(Request("docode"), "'", "''") & "' and PDC_REPTYPE='N' and PGC_DESC='" & DRTest(j).Item("PGC_DESC").ToString.Replace("'", "''") & "'", "", DataViewRowState.CurrentRows)
                            If DRResultHide.Length > 0 Then
                                VdtNorNull = True
                            Else
                                VdtNorNull = False
                            End If
                        Else
                            VdtNorNull = True
                        End If
                        If VdtNorNull = True Then
                            If Request("Type") = "Other" And
                                (Specimen = "I" Or Specimen = "N" Or Specimen = "X") Then

                            Else
                                If Request("ViewType") = "G" Then
                                    groupbycontent = groupbycontent & "<div id='DivGroup' class='SubText' >" &
                                    DRTest(j).Item("PGC_DESC").ToString & "</div><br/>"
                                ElseIf Request("ViewType") = "P" Then
                                    groupbycontent = groupbycontent & "<div  id='DivGroup' class='SubText' >" &
                                    DRTest(j).Item("PGC_DESC").ToString & "</div><br/>"
                                ElseIf Request("ViewType") = "D" Then
                                    groupbycontent = groupbycontent & "<div  id='DivGroup' class='SubText'>" &
                                    objGenFunction.GetDateString(DRTest(j).Item("BMD_COLL"), "dd/MM/yyyy") &
                                    "</div><br/>"
                                End If
                            End If
                        End If

                    End If
                    ' Prints an item heading with TESTGROUPDESC when the procedure code changes
                    ' and the row's PD_CODE differs from its tsc_pdcodesub. A row whose PD_CODE
                    ' equals tsc_pdcodesub gets no item heading. In Other mode, I/N/X rows get no
                    ' item heading.
                    If VdtNorNull = True Then
                        If Request("Type") = "Other" AndAlso
                            (DRTest(j).Item("PDC_REPTYPE") = "I" Or DRTest(j).Item("PDC_REPTYPE") = "N" Or DRTest(j).Item("PDC_REPTYPE") = "X") Then

                        Else
                            If PrevSlNo <> CGN AndAlso DRTest(j).Item("PD_CODE") <> DRTest(j).Item("tsc_pdcodesub") Then
                                groupbycontent = groupbycontent & NIXString(grpby, "")
                                groupbycontent = groupbycontent & "<div  id='DivItem' class='Items'>" & DRTest(j).Item("TESTGROUPDESC").ToString & "</div>"
                            End If
                        End If
                    End If
                    groupbycontent = groupbycontent & "<div class='Clear'></div>"

                    ' Report types I, N and X share the tabular layout: one table row per result,
                    ' with a new table and header row whenever the procedure code changes.
                    If DRTest(j).Item("PDC_REPTYPE") = "I" _
                        Or DRTest(j).Item("PDC_REPTYPE") = "N" _
                        Or DRTest(j).Item("PDC_REPTYPE") = "X" Then

                        ' In Other mode these types are dropped entirely, including the grpby
                        ' increment, so they never affect table opening.
                        If Request("Type") <> "Other" Then

                            ' A table opens on a procedure-code change or for the very first
                            ' tabular row. When it is not the loop's first row and the group key
                            ' is unchanged, NIXString output is emitted before it; on a group
                            ' change that call already happened at the heading step.
                            If Not PrevSlNo = CGN Or grpby = 0 Then

                                If PrevGroup = PGroup And j > 0 Then
                                    groupbycontent = groupbycontent & NIXString(grpby, Specimen)
                                End If
                                If objDoctorSettingsDto.EnableTextSelection = True Then
                                    groupbycontent = groupbycontent & "<div id='LabTable' class='InnTable selectdashBoard'>"
                                Else
                                    groupbycontent = groupbycontent & "<div id='LabTable' class='InnTable'>"
                                End If

                                groupbycontent = groupbycontent & "<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'>"
                                groupbycontent = groupbycontent & "<tbody>"
                                ' Header columns depend on the view. G and P show Date and Test
                                ' Name, and D shows only Test Name because the date is already the
                                ' group heading. All views then add Result, Normal Value, Unit,
                                ' Remarks and Advice.
                                If VdtNorNull = True Then
                                    If Request("ViewType") = "G" Then

                                        groupbycontent = groupbycontent _
                                        & "<tr> <td class='TableHead' width='20%'>Date</td><td class='TableHead'width='20%'>Test Name</td>"
                                    ElseIf Request("ViewType") = "D" Then
                                        groupbycontent = groupbycontent & "<tr><td class='TableHead' width='30%'>Test Name</td>"
                                    ElseIf Request("ViewType") = "P" Then
                                        groupbycontent = groupbycontent _
                                        & "<tr> <td class='TableHead' width='20%'>Date</td>"
                                        groupbycontent = groupbycontent _
                                        & "<td class='TableHead' width='20%'>Test Name</td>"
                                    End If
                                    groupbycontent = groupbycontent _
                                        & "<td width='10%' class='TableHead'>Result</td>" _
                                        & "<td width='10%' class='TableHead'>Normal Value</td>" _
                                        & "<td width='10%' class='TableHead'>Unit</td>" _
                                        & "<td width='20%' class='TableHead'>Remarks</td>" _
                                        & "<td width='10%' class='TableHead'>Advice</td></tr>"

                                End If

                            End If

                            ' With Module=WE, a result hidden by another doctor
                            ' (TSC_RESULTHIDE='Y' and a different DO_CODE) produces no row at all.
                            ' The requesting doctor's own hidden results are still printed.
                            If Request("Module") = "WE" And DRTest(j).Item("TSC_RESULTHIDE") = "Y" And DRTest(j).Item("DO_CODE") <> Request("docode") Then

                            Else
                                ' Records that a visible row was rendered, so later rows keep
                                ' headings enabled even if the group check above had turned them
                                ' off.
                                VdtNorNull = True
                                If Request("ViewType") = "G" Then
                                    ' In G view the row shows the full collection timestamp
                                    ' formatted with the invariant culture, so the AM/PM
                                    ' designator does not depend on the server culture. P view
                                    ' formats the same pattern through GetDateString.
                                    FromDate = CDate(DRTest(j).Item("BMD_COLL"))
                                    FooterN = FromDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
                                    ' The provisional style string sits inside the tr tag, so the
                                    ' whole row carries the provisional marking.
                                    groupbycontent = groupbycontent & "<tr " & PrevCount_styleBold & " ><td class='TableData' nowrap=''>" & FooterN & "</td><td class='TableData'>" & DRTest(j).Item("PDC_PRINT").ToString & "</td>"
                                ElseIf Request("ViewType") = "D" Then
                                    groupbycontent = groupbycontent & "<tr " & PrevCount_styleBold & "><td class='TableData' >" & DRTest(j).Item("PDC_PRINT").ToString & "</td>"
                                ElseIf Request("ViewType") = "P" Then
                                    FromDate = CDate(DRTest(j).Item("BMD_COLL"))
                                    groupbycontent = groupbycontent & "<tr " & PrevCount_styleBold & "><td class='TableData' >" & objGenFunction.GetDateString(FromDate, "dd/MM/yyyy hh:mm:ss tt") & "</td>"
                                    groupbycontent = groupbycontent & "<td class='TableData' nowrap=''>" & DRTest(j).Item("PDC_PRINT") & "</td>"
                                End If
                                ' Outside WE, a result whose TSC_RESULTHIDE is anything other than
                                ' N shows the restricted icon instead of its value. In WE, other
                                ' doctors' hidden rows were already skipped, so every remaining
                                ' row shows its value.
                                If DRTest(j).Item("TSC_RESULTHIDE") = "N" Or Request("Module") = "WE" Then
                                    ' Text results take precedence. A non-blank TSC_RESULT is
                                    ' printed as is with its symbol, and the numeric TSN_RESULT is
                                    ' used only when the text is null or blank.
                                    If Not IsDBNull(DRTest(j).Item("TSC_RESULT")) And Not DRTest(j).Item("TSC_RESULT").ToString.Trim = "" Then
                                        groupbycontent = groupbycontent & "<td  class='TableData FB'>" & PrevPage & "" & DRTest(j).Item("TSC_RESULT") & " " &
                                            IIf(IsDBNull(DRTest(j).Item("tsc_resultsymbol")), "", DRTest(j).Item("tsc_resultsymbol")) & "</td>"
                                    ElseIf Not IsDBNull(DRTest(j).Item("TSN_RESULT")) And
                                            Not DRTest(j).Item("TSN_RESULT").ToString.Trim = "" Then

                                        ' When both bounds are numeric, a value below
                                        ' TSN_FROM_NORM or above TSN_TO_NORM is printed in red,
                                        ' and the bounds themselves count as normal. With bounds 4
                                        ' and 10, a result of 10 prints plain and 10.5 prints red.
                                        ' Val turns the stored value into a number, so trailing
                                        ' non-numeric characters are dropped: 12abc shows as 12.
                                        If IsNumeric(DRTest(j).Item("TSN_FROM_NORM")) And
                                                IsNumeric(DRTest(j).Item("TSN_TO_NORM")) Then

                                            If DRTest(j).Item("TSN_RESULT") < DRTest(j).Item("TSN_FROM_NORM") _
                                                Or DRTest(j).Item("TSN_RESULT") > DRTest(j).Item("TSN_TO_NORM") Then
                                                groupbycontent = groupbycontent & "<td  class='TableData FB'>" & PrevPage & "<span style='color:red'>" & Val(DRTest(j).Item("TSN_RESULT")) & "  " & IIf(IsDBNull(DRTest(j).Item("tsc_resultsymbol")), "", DRTest(j).Item("tsc_resultsymbol")) & "</span></td>"
                                            Else
                                                groupbycontent = groupbycontent & "<td  class='TableData FB'>" & PrevPage & "" & Val(DRTest(j).Item("TSN_RESULT")) & "  " & IIf(IsDBNull(DRTest(j).Item("tsc_resultsymbol")), "", DRTest(j).Item("tsc_resultsymbol")) & "</td>"

                                            End If
                                        Else

                                            ' With non-numeric bounds no range check is possible,
                                            ' so the value is shown uncoloured.
                                            groupbycontent = groupbycontent & "<td  class='TableData FB'>" & PrevPage & "" & Val(DRTest(j).Item("TSN_RESULT")) & "  " & IIf(IsDBNull(DRTest(j).Item("tsc_resultsymbol")), "", DRTest(j).Item("tsc_resultsymbol")) & "</td>"
                                        End If
                                    Else
                                        ' When neither result column has content, an empty bold
                                        ' cell keeps the columns aligned with the header.
                                        groupbycontent = groupbycontent & "<td  class='TableData FB'></td>"

                                    End If
                                Else
                                    groupbycontent = groupbycontent & "<td  class='TableData FB' title='Restricted Result'><img src=../img/hidden.png></td>"
                                End If

                                ' Normal values for immunology (type I) come from a separate
                                ' lookup by sample number. They are filtered to this row's count
                                ' and sub-procedure, and several entries may share one cell.
                                If DRTest(j).Item("PDC_REPTYPE") = "I" Then
                                    dtNorm = BLL.GetNormalValue(DRTest(j).Item("BMC_SLNO"), "")
                                    groupbycontent = groupbycontent & "<td class='TableData'  >"
                                    NewP = 1
                                    DRNor = dtNorm.Select("BMC_CNT=" & DRTest(j).Item("BMC_CNT").ToString & " and TSC_PDCODESUB='" & DRTest(j).Item("TSC_PDCODESUB").ToString & "'", "", DataViewRowState.CurrentRows)
                                    For k As Integer = 0 To DRNor.Length - 1
                                        If DRNor(k).Item("PDC_REPTYPE").ToString = "I" Then
                                            If Trim(DRNor(k).Item("IMM_NORMVAL_DESC").ToString) <> "" Then
                                                If NewP >= 2 Then
                                                    groupbycontent = groupbycontent & " <br/> "
                                                End If
                                                groupbycontent = groupbycontent & IIf(IsDBNull(DRNor(k).Item("IMM_NORMVAL_DESC")), "", DRNor(k).Item("IMM_NORMVAL_DESC") & " ")
                                            End If
                                            If Trim(DRNor(k).Item("NrcVal").ToString) <> "" Then
                                                groupbycontent = groupbycontent & IIf(IsDBNull(DRNor(k).Item("NrcVal")), "", "(" & DRNor(k).Item("NrcVal") & ") ")
                                            End If
                                            If DRNor(k).Item("IMM_NORMVAL_from") > 0 _
                                            And DRNor(k).Item("IMM_NORMVAL_to") > 0 Then
                                                groupbycontent = groupbycontent & DRNor(k).Item("IMM_NORMVAL_from")
                                                groupbycontent = groupbycontent & " - "
                                                groupbycontent = groupbycontent & DRNor(k).Item("IMM_NORMVAL_to")
                                            ElseIf DRNor(k).Item("IMM_NORMVAL_from") > 0 _
                                            And DRNor(k).Item("IMM_NORMVAL_to") = 0 Then
                                                groupbycontent = groupbycontent & DRNor(k).Item("IMM_NORMVAL_from")
                                            ElseIf DRNor(k).Item("IMM_NORMVAL_from") = 0 _
                                            And DRNor(k).Item("IMM_NORMVAL_to") > 0 Then
                                                groupbycontent = groupbycontent & DRNor(k).Item("IMM_NORMVAL_to")
                                            End If
                                            NewP = NewP + 1
                                        End If
                                    Next
                                    groupbycontent = groupbycontent & "</td>"
                                ElseIf Not IsDBNull(DRTest(j).Item("TSC_RESULT")) And
                                        Not DRTest(j).Item("TSC_RESULT").ToString.Trim = "" Then
                                    groupbycontent = groupbycontent & _
                                        "<td class='TableData'>" & _
                                         IIf(IsDBNull(DRTest(j).Item("TSC_NORMAL")), "", DRTest(j).Item("TSC_NORMAL")) & _
                                         "</td>"
                                ElseIf Not IsDBNull(DRTest(j).Item("TSN_RESULT")) And
                                   Not DRTest(j).Item("TSN_RESULT").ToString.Trim = "" Then
                                    ' Numeric ranges use the pattern ###0.##, which keeps at most
                                    ' two decimals and drops trailing zeros, so bounds 3.50 and 10
                                    ' print 3.5-10. A zero lower bound prints 0-upper. A negative
                                    ' upper bound prints only that value, with no range.
                                    If IsNumeric(DRTest(j).Item("TSN_FROM_NORM")) And
                                           IsNumeric(DRTest(j).Item("TSN_TO_NORM")) Then
                                        If DRTest(j).Item("TSN_TO_NORM") >= 0 Then 'This condition added for fixing empty result showing issue in wardemr and doctor page(when Group by Dates selected)
                                            If DRTest(j).Item("TSN_FROM_NORM") = 0 Then
                                                groupbycontent = groupbycontent & "<td class='TableData'>0"
                                            Else
                                                groupbycontent = groupbycontent & "<td class='TableData'>" & Format(DRTest(j).Item("TSN_FROM_NORM"), ("###0.##"))
                                            End If
                                            groupbycontent = groupbycontent & "-" & Format(DRTest(j).Item("TSN_TO_NORM"), ("###0.##")) & "</td>"
                                        Else
                                            groupbycontent = groupbycontent & "<td class='TableData'>" & Format(DRTest(j).Item("TSN_TO_NORM"), ("###0.##")) & "</td>"
                                        End If

                                    Else
                                        ' Non-numeric bounds give an empty normal-value cell,
                                        ' matching the uncoloured result above.
                                        groupbycontent = groupbycontent & "<td class='TableData'></td>"
                                    End If
                                Else
                                    ' A blank result also gets an empty normal-value cell, so the
                                    ' row keeps its column count.
                                    groupbycontent = groupbycontent & "<td class='TableData'></td>"
                                End If
                                ' Unit, remarks and advice are appended straight from the row.
                                ' Together with the cells above, each row has the same number of
                                ' cells as its view's header.
                                groupbycontent = groupbycontent _
                                    & "<td class='TableData'>" & DRTest(j).Item("TSC_UNITS") _
                                            & "      </td>" _
                                    & "<td class='TableData TValue '>" & DRTest(j).Item("TESTREMARKS") _
                                    & "</td>" _
                                       & "<td class='TableData TValue '>" & DRTest(j).Item("tsc_advice") _
                                    & "</td>" _
                                    & "</tr>"

                                ' A second row carries status remarks when either remark field is
                                ' present. If there are patient-informed remarks, the row splits
                                ' into a 3-column cell and a 4-column cell; otherwise a single
                                ' cell spans 7 columns. Both remark texts are trimmed and
                                ' HTML-encoded before output.
                                If (Not IsDBNull(DRTest(j).Item("DoctorViewRemarks")) Or Not IsDBNull(DRTest(j).Item("PatientInformRemarks"))) Then
                                    groupbycontent = groupbycontent & "<tr>"
                                    If Not IsDBNull(DRTest(j).Item("PatientInformRemarks")) Then
                                        groupbycontent = groupbycontent & "<td colspan='3' style='white-space: normal;word-break: break-word;'>"
                                    Else
                                        groupbycontent = groupbycontent & "<td colspan='7'>"
                                    End If
                                    groupbycontent = groupbycontent & "<div>"
                                    groupbycontent = groupbycontent & "    <span style='border-radius: 0px 10px 10px 0px;font-weight:bold;'>Investigation status remarks : </span>"

                                    If Not IsDBNull(DRTest(j).Item("DoctorViewRemarks")) Then
                                        groupbycontent = groupbycontent & "    <span>" & Server.HtmlEncode(Trim(DRTest(j).Item("DoctorViewRemarks"))) & "</span> "
                                    End If
                                    groupbycontent = groupbycontent & "</td></div>"

                                    If Not IsDBNull(DRTest(j).Item("PatientInformRemarks")) Then
                                        groupbycontent = groupbycontent & "   <td colspan='4' style='white-space: normal;word-break: break-word;'><div> <span style='border-radius: 0px 10px 10px 0px;font-weight:bold;'>Patient Informed remarks : </span>"
                                        groupbycontent = groupbycontent & "    <span>" & Server.HtmlEncode(Trim(DRTest(j).Item("PatientInformRemarks"))) & "</span> </td></div>"
                                    End If

                                    groupbycontent = groupbycontent & "</tr></div>"
                                    groupbycontent = groupbycontent & "<div class='Clear'></div>"
                                End If

                            End If
                            ' grpby advances for every I/N/X row handled outside Other mode,
                            ' including rows skipped as hidden in WE. After the first one, the
                            ' grpby = 0 shortcut no longer forces a new table.
                            grpby = grpby + 1
                        End If

                    ElseIf DRTest(j).Item("PDC_REPTYPE") = "H" _
                        Or DRTest(j).Item("PDC_REPTYPE") = "J" _
                        Or DRTest(j).Item("PDC_REPTYPE") = "K" Then
                        ' Histopathology types H, J and K print their details as text sections
                        ' instead of table rows. NIXString output comes first, as in every other
                        ' non-tabular branch.
                        groupbycontent = groupbycontent & NIXString(grpby, "")

                        ' Clearing the shared builder keeps the previous row's detail block from
                        ' being appended a second time.
                        testContent.Clear()
                        testContent.Append("")

                        ' Hospital settings are read once for each histopathology row. A
                        ' DisplayBiopsyInfo of N labels the number as Lab Number; any other value
                        ' labels it Biopsy Number.
                        Dim objHosdto = New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto()
                        objHosdto = objSettingsBLL.GetHospitalSettings()
                        Dim drHist() As DataRow
                        ' Keeps only the histopathology records whose TSC_MAIN_PDCODESUB equals
                        ' this row's procedure code. With none, an empty table makes the loop
                        ' below print nothing beyond the Test line.
                        drHist = BLL.GetHistopathology(DRTest(j).Item("BMC_SLNO"), DRTest(j).Item("BMC_CNT")).Select("TSC_MAIN_PDCODESUB='" & DRTest(j).Item("PD_CODE") & "'")
                        If drHist.Count > 0 Then
                            dtHistopathology = drHist.CopyToDataTable
                        Else
                            dtHistopathology = New DataTable
                        End If
                        groupbycontent = groupbycontent & "<div  id='DivTests' class='Tests'>Test : " & DRTest(j).Item("pdc_desc").ToString & "</div>"

                        ' Each record prints a date row, the specimen, the number, and the
                        ' narrative sections in a fixed order, followed by the footer note and any
                        ' addendum entries.
                        For history As Integer = 0 To dtHistopathology.Rows.Count - 1

                            ' Categorize receives the previous and current group keys with the
                            ' group description, sample date and print name, and its output heads
                            ' each record.
                            testContent.Append(Categorize(PrevGroup, PGroup, DRTest(j).Item("PGC_DESC"), DRTest(j).Item("BMD_DATE"), DRTest(j).Item("PDC_PRINT")))
                            testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")
                            testContent.Append("<tr>")


                            ' A missing date becomes an empty cell, so the three-cell date row
                            ' keeps its shape.
                            If Not IsDBNull(dtHistopathology.Rows(history)("HPD_COLLECT")) Then
                                testContent.Append("<td class='TableData'>" & "Collected Date:" & objGenFunction.GetDateString(dtHistopathology.Rows(history)("HPD_COLLECT"), "dd/MM/yyyy") & "</td>")
                            Else
                                testContent.Append("<td></td>")
                            End If
                            If Not IsDBNull(dtHistopathology.Rows(history)("HPD_RECVD")) Then
                                testContent.Append("<td class='TableData'>" & "Received Date:" & objGenFunction.GetDateString(dtHistopathology.Rows(history)("HPD_RECVD"), "dd/MM/yyyy") & "</td>")
                            Else
                                testContent.Append("<td></td>")
                            End If
                            If Not IsDBNull(dtHistopathology.Rows(history)("HPD_REPORTON")) Then
                                testContent.Append("<td class='TableData'>" & "Reported Date:" & objGenFunction.GetDateString(dtHistopathology.Rows(history)("HPD_REPORTON"), "dd/MM/yyyy") & "</td>")
                            Else
                                testContent.Append("<td></td>")
                            End If
                            testContent.Append("</tr>")


                            ' The pattern decides whether a stored field already holds markup. It
                            ' matches elements that close with />, br, hr, input, wbr or comment
                            ' openers, or any paired element such as <b>x</b>. A field with no
                            ' match is treated as plain text.
                            Dim Pattern As String = "<(?=.*? .*?\/ ?>|br|hr|input|!--|wbr)[a-z]+.*?>|<([a-z]+).*?<\/\1>"
                            Dim options As RegexOptions = RegexOptions.IgnoreCase

                            Dim Matched As String
                            Dim isanHtml As Boolean

                            Matched = ""
                            isanHtml = True ' Assume it's a HTML field
                            ' For a field that holds markup, every & is spaced out and the common
                            ' entities are then joined back up, so a stray ampersand shows as a
                            ' spaced & while entities survive: a&b becomes a & b, and x&amp;y
                            ' becomes x &amp;y. Existing <br /> tags are wrapped in spans.
                            Dim sourceString As String = dtHistopathology.Rows(history)("HPC_SPECIMEN").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                            ' Matched ends up holding the last match; only whether it is empty
                            ' matters.
                            For Each m As Match In Regex.Matches(sourceString, Pattern, options)
                                Matched = m.Value
                            Next
                            ' Plain text is escaped instead. The raw field is re-read, so the
                            ' spacing above is discarded; &, < and > become entities, each with a
                            ' leading space, and line endings become <br />. CRLF is replaced
                            ' before a lone CR or LF, so a CRLF between two words gives one break,
                            ' not two.
                            If Matched = "" Then
                                isanHtml = False
                                sourceString = dtHistopathology.Rows(history)("HPC_SPECIMEN").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                            End If
                            testContent.Append("<tr><td class='TableData' colspan='3'><b>Specimen#:</b>" & sourceString & _
                                                "</td></tr>")
                            testContent.Append("</tbody></table>")
                            ' The heading text comes from the hospital setting read above, and
                            ' LAB_NO follows it inside an article.
                            testContent.Append("<div class='ReportHeader'>" & IIf(objHosdto.DisplayBiopsyInfo = "N", "Lab Number", "Biopsy Number") & "</div><br />")
                            testContent.Append("<div><article>" & dtHistopathology.Rows(history)("LAB_NO").ToString & "</article></div>")

                            testContent.Append("<div class='ReportHeader'>Type of Specimen:</div><br />")
                            'To maintain tab format save


                            Dim sourceType As String = dtHistopathology.Rows(history)("HPC_SITETAKEN").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                            ' The same detect-then-escape sequence repeats for each narrative
                            ' field: site taken, clinical details, history, gross and microscopic
                            ' descriptions, diagnosis, comment and addendum. Matched is reset
                            ' before each field, so a match in one field cannot mark the next one
                            ' as markup.
                            Matched = ""
                            For Each m As Match In Regex.Matches(sourceType, Pattern, options)
                                Matched = m.Value
                            Next
                            If Matched = "" Then
                                isanHtml = False
                                sourceType = dtHistopathology.Rows(history)("HPC_SITETAKEN").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                            End If
                            testContent.Append("<div><article>" & sourceType & "</article></div>")
                            testContent.Append("<div class='ReportHeader'>Clinical Details:</div><br />")
                            'To maintain tab format save
                            Dim sourceClin As String

                            sourceClin = "" & dtHistopathology.Rows(history)("HPC_CLINICAL").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                            Matched = ""
                            isanHtml = True
                            For Each m As Match In Regex.Matches(sourceClin, Pattern, options)
                                Matched = m.Value
                            Next
                            If Matched = "" Then
                                isanHtml = False
                                sourceClin = dtHistopathology.Rows(history)("HPC_CLINICAL").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                            End If
                            testContent.Append("<div ><article>" & sourceClin & "</article></div>")

                            testContent.Append("<div class='ReportHeader'>Provisional Clinical Diagnosis:</div><br />")
                            'To maintain tab format save
                            Dim sourceHist As String

                            sourceHist = "" & dtHistopathology.Rows(history)("HPC_HISTORY").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                            Matched = ""
                            isanHtml = True
                            For Each m As Match In Regex.Matches(sourceHist, Pattern, options)
                                Matched = m.Value
                            Next
                            If Matched = "" Then
                                isanHtml = False
                                sourceHist = dtHistopathology.Rows(history)("HPC_HISTORY").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                            End If
                            testContent.Append("<div><article>" & sourceHist & "</article></div>")

                            testContent.Append("<div class='ReportHeader'>Gross Description:</div><br />")
                            'To maintain tab format save
                            Dim sourceMACRO As String

                            sourceMACRO = "" & dtHistopathology.Rows(history)("HPC_MACROSCOPIC").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                            Matched = ""
                            isanHtml = True
                            For Each m As Match In Regex.Matches(sourceMACRO, Pattern, options)
                                Matched = m.Value
                            Next
                            If Matched = "" Then
                                isanHtml = False
                                sourceMACRO = dtHistopathology.Rows(history)("HPC_MACROSCOPIC").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                            End If
                            testContent.Append("<div ><article>" & sourceMACRO & "</article></div>")
                            testContent.Append("<div class='ReportHeader'>Microscopic Description:</div><br />")
                            'To maintain tab format save
                            Dim CsourceMICROSCO As String

                            CsourceMICROSCO = "" & dtHistopathology.Rows(history)("HPC_MICROSCOPIC").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                            Matched = ""
                            isanHtml = True
                            For Each m As Match In Regex.Matches(CsourceMICROSCO, Pattern, options)
                                Matched = m.Value
                            Next
                            If Matched = "" Then
                                isanHtml = False
                                CsourceMICROSCO = dtHistopathology.Rows(history)("HPC_MICROSCOPIC").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                            End If
                            testContent.Append("<div ><article>" & CsourceMICROSCO & "</article></div>")
                            testContent.Append("<div class='ReportHeader'>Diagnosis:</div><br />")
                            'To maintain tab format save
                            Dim sourceDxony As String

                            sourceDxony = "" & dtHistopathology.Rows(history)("HPC_DIAGNOSIS").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                            Matched = ""
                            isanHtml = True
                            For Each m As Match In Regex.Matches(sourceDxony, Pattern, options)
                                Matched = m.Value
                            Next
                            If Matched = "" Then
                                isanHtml = False
                                sourceDxony = dtHistopathology.Rows(history)("HPC_DIAGNOSIS").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                            End If
                            testContent.Append("<div><article>" & sourceDxony & "</article></div>")

                            testContent.Append("<div class='ReportHeader'>Comment:</div><br />")
                            Dim sourceCommnt As String

                            sourceCommnt = "" & dtHistopathology.Rows(history)("HDC_COMMENTDETL").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                            Matched = ""
                            isanHtml = True
                            For Each m As Match In Regex.Matches(sourceCommnt, Pattern, options)
                                Matched = m.Value
                            Next
                            If Matched = "" Then
                                isanHtml = False
                                sourceCommnt = dtHistopathology.Rows(history)("HDC_COMMENTDETL").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                            End If
                            testContent.Append("<div ><article>" & sourceCommnt & "</article></div>")

                            testContent.Append("<div class='ReportHeader'>Addendum:</div><br />")
                            'To maintain tab format save
                            Dim sourceAddendum As String

                            sourceAddendum = "" & dtHistopathology.Rows(history)("HPC_ADDENDUM").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                            Matched = ""
                            isanHtml = True
                            For Each m As Match In Regex.Matches(sourceAddendum, Pattern, options)
                                Matched = m.Value
                            Next
                            If Matched = "" Then
                                isanHtml = False
                                sourceAddendum = dtHistopathology.Rows(history)("HPC_ADDENDUM").ToString.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                            End If
                            testContent.Append("<div ><article>" & sourceAddendum & "</article></div>")

                            ' The footer-note lookup takes this row's sample, count and procedure
                            ' with fixed flags. Its arguments do not depend on the histopathology
                            ' record, so every record of one row prints the same note.
                            Dim dtInterpretation As DataTable = (New Cylaza.Sysatro.CAS.Domain.LabResultBLL()).GetInterPretation(DRTest(j).Item("BMC_SLNO"), DRTest(j).Item("BMC_CNT"), DRTest(j).Item("PD_CODE"), DRTest(j).Item("PD_CODE"), "N"c, "Y"c, "P")

                            ' The note prints only when the first returned row has a non-null
                            ' interpretation, and it is styled pre-wrap so its own line breaks
                            ' show.
                            If (dtInterpretation IsNot Nothing AndAlso dtInterpretation.Rows.Count > 0) _
                            AndAlso Not IsDBNull(dtInterpretation.Rows(0)("interepretation")) Then
                                testContent.Append("<div class='ReportHeader'>Footer Note:</div><br />")
                                testContent.Append("<div style='white-space: pre-wrap;'><article>" & dtInterpretation.Rows(0)("interepretation") & "</article></div>")
                            End If

                            ' Any flag value other than N means addendum entries exist. Each
                            ' entry's Aec_Data prints as its own article, in the order returned.
                            If dtHistopathology.Rows(history)("Tsc_Addendumentered") <> "N" Then
                                testContent.Append("<div class='ReportHeader'>Addendum:</div>")
                                Dim dtAddendumEntry_HO = BLL.GetAddendumResultEntry(dtHistopathology.Rows(history)("bmc_slno"), dtHistopathology.Rows(history)("bmc_cnt"), dtHistopathology.Rows(history)("pd_code"), dtHistopathology.Rows(history)("tsc_pdcodesub"), "EMR")

                                For AddHitorpoth As Integer = 0 To dtAddendumEntry_HO.Rows.Count - 1
                                    testContent.Append("<div ><article>" & dtAddendumEntry_HO.Rows(AddHitorpoth).Item("Aec_Data") & "</article></div><br/>")
                                Next

                            End If

                        Next

                        ' All record blocks of this row are appended together after the record
                        ' loop.
                        groupbycontent = groupbycontent & testContent.ToString()

                    ElseIf DRTest(j).Item("PDC_REPTYPE") = "M" _
                        Or DRTest(j).Item("PDC_REPTYPE") = "C" Then
                        groupbycontent = groupbycontent & NIXString(grpby, "")

                        ' Microbiology types M and C fetch culture data by sample number and
                        ' count. The first returned row supplies the header fields, and every row
                        ' supplies one antibiotic line.
                        dtMicrobio = BLL.GetMicrobiology(DRTest(j).Item("BMC_SLNO"), DRTest(j).Item("BMC_CNT").ToString, "", "")

                        groupbycontent = groupbycontent _
                            & "<table class='SubText' style='height: 15px;'><tr>" _
                            & "<td>Test : <b>" & DRTest(j).Item("PDC_PRINT").ToString & "</b></td>" _
                            & "<td></td>" _
                            & "</tr></table><br/>"

                        testContent.Clear()
                        testContent.Append("")
                        ' Without microbiology rows only the Test line is printed, because both
                        ' the header and the tables depend on row 0.
                        If dtMicrobio.Rows.Count > 0 Then

                            testContent.Append(Categorize(PrevGroup, PGroup, DRTest(j).Item("PGC_DESC"), DRTest(j).Item("BMD_DATE"), DRTest(j).Item("PDC_PRINT")))
                            testContent.Append("<div class='ReportHeader'>Investigation:</div>" _
                                                & dtMicrobio.Rows(0)("MIC_DESC") _
                                                & "<br />")
                            testContent.Append("<div class='ReportHeader'>Date:</div>" _
                                                & dtMicrobio.Rows(0)("BMD_COLL") _
                                                & "<br />")
                            testContent.Append("<div class='ReportHeader'>Specimen:</div>" _
                                                & dtMicrobio.Rows(0)("SMC_DESC") _
                                                & "<br />")
                            testContent.Append("<div class='ReportHeader'>Specimen Type:</div>" _
                                                & dtMicrobio.Rows(0)("MRC_FLUIDTYPE") _
                                                & "<br />")
                            ' The smear and culture report lines are left out when null, while the
                            ' other header fields print even when empty.
                            If Not IsDBNull(dtMicrobio.Rows(0)("MRC_SMEAR")) Then
                                testContent.Append("<div class='ReportHeader'>Smear/Deposit:</div>" _
                                                    & dtMicrobio.Rows(0)("MRC_SMEAR") _
                                                    & "<br />")
                            End If
                            If Not IsDBNull(dtMicrobio.Rows(0)("MRC_CULTUREREPORT")) Then
                                testContent.Append("<div class='ReportHeader'>Culture Report:</div>" _
                                                    & dtMicrobio.Rows(0)("MRC_CULTUREREPORT") _
                                                    & "<br />")
                            End If
                            testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")
                            testContent.Append("<tr>" _
                                                & "<td class='TableHead'>Organism Isolated: </td>" _
                                                & "<td class='TableHead'>Growth/Colony/ml:</td>" _
                                                & "</tr>")
                            ' Organism rows 1 to 4 print only when the organism or its growth
                            ' value is present, each numbered by its position.
                            If Not IsDBNull(dtMicrobio.Rows(0)("ORC_DESC1")) Or Not IsDBNull(dtMicrobio.Rows(0)("GRC_DESC1")) Then
                                testContent.Append("<tr><td class='TableData'>" & "1." & dtMicrobio.Rows(0)("ORC_DESC1") & " </td><td class='TableData'>" & "1." & dtMicrobio.Rows(0)("GRC_DESC1") & "</td></tr>")

                            End If
                            If Not IsDBNull(dtMicrobio.Rows(0)("ORC_DESC2")) Or Not IsDBNull(dtMicrobio.Rows(0)("GRC_DESC2")) Then
                                testContent.Append("<tr><td class='TableData'>" & "2." & dtMicrobio.Rows(0)("ORC_DESC2") & " </td><td class='TableData'>" & "2." & dtMicrobio.Rows(0)("GRC_DESC2") & "</td></tr>")

                            End If
                            If Not IsDBNull(dtMicrobio.Rows(0)("ORC_DESC3")) Or Not IsDBNull(dtMicrobio.Rows(0)("GRC_DESC3")) Then
                                testContent.Append("<tr><td class='TableData'>" & "3." & dtMicrobio.Rows(0)("ORC_DESC3") & " </td><td class='TableData'>" & "3." & dtMicrobio.Rows(0)("GRC_DESC3") & "</td></tr>")
                            End If
                            If Not IsDBNull(dtMicrobio.Rows(0)("ORC_DESC4")) Or Not IsDBNull(dtMicrobio.Rows(0)("GRC_DESC4")) Then
                                testContent.Append("<tr><td class='TableData'>" & "4." & dtMicrobio.Rows(0)("ORC_DESC4") & " </td><td class='TableData'>" & "4." & dtMicrobio.Rows(0)("GRC_DESC4") & "</td></tr>")
                            End If

                            testContent.Append("</tbody></table>")
                            testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>ANTIBIOTIC SENSITIVITY</b></h4>")

                            testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")


                            testContent.Append("<tr><td class='TableHead' width='40%'><b>Antibiotics</b></td><td class='TableHead' colspan='4' width='40%' align='left'><b>Sensitivity</b></td><td class='TableHead' width='20%'><b>Min. Zone</b></td></tr>")

                        End If

                        ' For an empty table this loop runs zero times, so the table-opening and
                        ' table-closing tags, both guarded by Rows.Count > 0, stay balanced.
                        For Micro As Integer = 0 To dtMicrobio.Rows.Count - 1

                            testContent.Append("<tr><td class='TableData'>" & dtMicrobio.Rows(Micro)("ANC_DESC") & " </td><td class='TableData'>" & dtMicrobio.Rows(Micro)("MRC_SEN1") & "</td>")
                            testContent.Append("<td class='TableData'>" & dtMicrobio.Rows(Micro)("MRC_SEN2") & "</td><td class='TableData'>" & dtMicrobio.Rows(Micro)("MRC_SEN3") & "</td>")
                            testContent.Append("<td class='TableData'>" & dtMicrobio.Rows(Micro)("MRC_SEN4") & "</td><td class='TableData'>" & dtMicrobio.Rows(Micro)("ANC_MINIMUM") & "</td></tr>")


                        Next
                        If dtMicrobio.Rows.Count > 0 Then

                            testContent.Append("</tbody></table>")
                            testContent.Append("<span style='color:red'>*</span><span> S - Sensitive R - Resistant I - Intermediate MS - Moderately sensitive</span><br />")
                        End If
                        groupbycontent = groupbycontent & testContent.ToString

                    ElseIf DRTest(j).Item("PDC_REPTYPE") = "G" Then
                        groupbycontent = groupbycontent & NIXString(grpby, "")
                        ' Glucose tolerance takes its date and time from the first row's
                        ' collection timestamp, with the time formatted in the invariant culture.
                        ' Each row then prints the test name, fasting blood result and unit,
                        ' normal value, urine result and urine unit.
                        dtGTTResult = BLL.GetGlucoseToleranceTest(DRTest(j).Item("BMC_SLNO"), DRTest(j).Item("BMC_CNT").ToString)
                        testContent.Clear()
                        testContent.Append("")
                        If dtGTTResult.Rows.Count > 0 Then


                            testContent.Append(Categorize(PrevGroup, PGroup, DRTest(j).Item("PGC_DESC"), DRTest(j).Item("BMD_DATE"), DRTest(j).Item("PDC_PRINT")))

                            FromDate = CDate(dtGTTResult.Rows(0)("BMD_COLL"))
                            FooterN = FromDate.ToString("hh:mm:ss tt", CultureInfo.InvariantCulture)
                            testContent.Append("<div class='ReportHeader'>Sample Date:</div>" & objGenFunction.GetDateString(dtGTTResult.Rows(0)("BMD_COLL"), "dd/MM/yyyy") _
                                                & "<br />")
                            testContent.Append("<div class='ReportHeader'>Time:</div>" & FooterN _
                                                & "<br />")
                            testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>GTT Report</b></h4>")
                            testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")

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
                        For GGT As Integer = 0 To dtGTTResult.Rows.Count - 1

                            testContent.Append("<tr><td class='TableData'>" & dtGTTResult.Rows(GGT)("gtc_desc") & " </td>")
                            testContent.Append("<td class='TableData' align='right'>" & dtGTTResult.Rows(GGT)("GTC_FAST") & "</td><td class='TableData' align='left'>" & dtGTTResult.Rows(GGT)("GTC_UNIT") & "</td>")
                            testContent.Append("<td class='TableData' align='center'>" & dtGTTResult.Rows(GGT)("GTC_NORMAL") & "</td><td class='TableData' align='right'>" & dtGTTResult.Rows(GGT)("GTC_URINE") & "</td>")
                            testContent.Append("<td class='TableData' align='left'>" & dtGTTResult.Rows(GGT)("gtc_urunit") & "</td></tr>")
                        Next
                        groupbycontent = groupbycontent & testContent.ToString
                    ElseIf DRTest(j).Item("PDC_REPTYPE") = "D" Then
                        groupbycontent = groupbycontent & NIXString(grpby, "")
                        ' The differential count prints one row per record across ten cell-type
                        ' columns. The table is closed only when its header was opened.
                        dtDCC = BLL.GetDifferentialCountResult(DRTest(j).Item("BMC_SLNO"), DRTest(j).Item("BMC_CNT").ToString)
                        testContent.Clear()
                        testContent.Append("")
                        If dtDCC.Rows.Count > 0 Then

                            testContent.Append(Categorize(PrevGroup, PGroup, DRTest(j).Item("PGC_DESC"), DRTest(j).Item("BMD_DATE"), DRTest(j).Item("PDC_PRINT")))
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
                        For Diff As Integer = 0 To dtDCC.Rows.Count - 1

                            testContent.Append("<tr><td class='TableData' align='right'>" & dtDCC.Rows(Diff)("dcc_neutro") & " </td>")

                            testContent.Append("<td class='TableData' align='right'>" & dtDCC.Rows(Diff)("dcc_lymph") & "</td>")
                            testContent.Append("<td class='TableData' align='right'>" & dtDCC.Rows(Diff)("dcc_eosin") & "</td>")
                            testContent.Append("<td class='TableData' align='right'>" & dtDCC.Rows(Diff)("dcc_mono") & "</td>")
                            testContent.Append("<td class='TableData' align='right'>" & dtDCC.Rows(Diff)("dcc_baso") & "</td>")
                            testContent.Append("<td class='TableData' align='right'>" & dtDCC.Rows(Diff)("dcc_blast") & "</td>")
                            testContent.Append("<td class='TableData' align='right'>" & dtDCC.Rows(Diff)("dcc_pmyelo") & "</td>")
                            testContent.Append("<td class='TableData' align='right'>" & dtDCC.Rows(Diff)("dcc_myelo") & "</td>")
                            testContent.Append("<td class='TableData' align='right'>" & dtDCC.Rows(Diff)("dcc_mmyelo") & "</td>")
                            testContent.Append("<td class='TableData' align='left'>" & dtDCC.Rows(Diff)("dcc_others") & "</td></tr>")
                        Next
                        If dtDCC.Rows.Count > 0 Then
                            testContent.Append("</tbody></table>")
                        End If
                        groupbycontent = groupbycontent & testContent.ToString

                    ElseIf DRTest(j).Item("PDC_REPTYPE") = "P" Then
                        groupbycontent = groupbycontent & NIXString(grpby, "")

                        ' Type P reuses the microbiology data but lists the antibiotics taken with
                        ' dose and duration, then the opinion from the first row.
                        dtMicrobio = BLL.GetMicrobiology(DRTest(j).Item("BMC_SLNO"), DRTest(j).Item("BMC_CNT").ToString, "", "")
                        testContent.Clear()
                        testContent.Append("")
                        If dtMicrobio.Rows.Count > 0 Then
                            testContent.Append(Categorize(PrevGroup, PGroup, DRTest(j).Item("PGC_DESC"), DRTest(j).Item("BMD_DATE"), DRTest(j).Item("PDC_PRINT")))
                            testContent.Append("<div class='ReportHeader'>Investigation:</div>" _
                                                & dtMicrobio.Rows(0)("MIC_DESC") & _
                                                "<br />")
                            testContent.Append("<div class='ReportHeader'>Specimen:</div>" _
                                                & dtMicrobio.Rows(0)("SMC_DESC") _
                                                & "<br />")
                            testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>ANTIBIOTIC SENSITIVITY</b></h4>")
                            testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")

                            testContent.Append("<tr><td class='TableHead' width='10%'>Antibiotics Taken </td><td class='TableHead' width='40%'>Antibiotics </td>" _
                                                & "<td class='TableHead'  width='20%' align='right'>Doze</td><td class='TableHead' align='right' width='20%'>Duration</td></tr>")

                        End If
                        For Micro As Integer = 0 To dtMicrobio.Rows.Count - 1

                            testContent.Append("<tr><td class='TableData'>" & dtMicrobio.Rows(Micro)("MRC_ANTITAKEN") & " </td><td class='TableData'>" & dtMicrobio.Rows(Micro)("ANC_DESC") & "</td>")
                            testContent.Append("<td class='TableData' align='right'>" & dtMicrobio.Rows(Micro)("DOZE") & "</td><td class='TableData'align='right' >" & dtMicrobio.Rows(Micro)("DURATION") & "</td></tr>")


                        Next
                        If dtMicrobio.Rows.Count > 0 Then
                            testContent.Append("</tbody></table>")
                            testContent.Append("<span style='color:red'>*</span><span> S - Sensitive R - Resistant I - Intermediate MS - Moderately sensitive</span><br />")
                            testContent.Append("<div class='ReportHeader'>Opinion:</div>" _
                  & dtMicrobio.Rows(0)("MRC_OPINION") _
                  & "<br/>")
                        End If
                        groupbycontent = groupbycontent & testContent.ToString

                    ElseIf DRTest(j).Item("PDC_REPTYPE") = "L" Then
                        groupbycontent = groupbycontent & NIXString(grpby, "")

                        ' Type L prints all four organism rows even when they are empty, unlike M
                        ' and C. Each antibiotic row's comment column shows MRC_OPINION.
                        dtMicrobio = BLL.GetMicrobiology(DRTest(j).Item("BMC_SLNO"), DRTest(j).Item("BMC_CNT").ToString, "", "")
                        testContent.Clear()
                        testContent.Append("")
                        If dtMicrobio.Rows.Count > 0 Then
                            testContent.Append(Categorize(PrevGroup, PGroup, DRTest(j).Item("PGC_DESC"), DRTest(j).Item("BMD_DATE"), DRTest(j).Item("PDC_PRINT")))

                            testContent.Append("<div class='ReportHeader'>Investigation:</div>" _
                                               & dtMicrobio.Rows(0)("MIC_DESC") & _
                                               "<br />")
                            testContent.Append("<div class='ReportHeader'>Specimen:</div>" _
                                                & dtMicrobio.Rows(0)("SMC_DESC") _
                                                & "<br />")
                            testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")

                            testContent.Append("<tr><td class='TableHead'>Organism Isolated: </td><td class='TableHead'>Growth/Colony/ml:</td></tr>")

                            testContent.Append("<tr><td class='TableData'>" & "1." & dtMicrobio.Rows(0)("ORC_DESC1") & " </td><td class='TableData'>" & "1." & dtMicrobio.Rows(0)("GRC_DESC1") & "</td></tr>")
                            testContent.Append("<tr><td class='TableData'>" & "2." & dtMicrobio.Rows(0)("ORC_DESC2") & " </td><td class='TableData'>" & "2." & dtMicrobio.Rows(0)("GRC_DESC2") & "</td></tr>")
                            testContent.Append("<tr><td class='TableData'>" & "3." & dtMicrobio.Rows(0)("ORC_DESC3") & " </td><td class='TableData'>" & "3." & dtMicrobio.Rows(0)("GRC_DESC3") & "</td></tr>")
                            testContent.Append("<tr><td class='TableData'>" & "4." & dtMicrobio.Rows(0)("ORC_DESC4") & " </td><td class='TableData'>" & "4." & dtMicrobio.Rows(0)("GRC_DESC4") & "</td></tr>")

                            testContent.Append("</tbody></table>")
                            testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>ANTIBIOTIC SENSITIVITY</b></h4>")
                            testContent.Append("<table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>")

                            testContent.Append("<tr><td class='TableHead' width='40%'>Antibiotics </td><td class='TableHead' colspan='4' width='40%' align='center'>Sensitivity</td><td class='TableHead' width='20%'>Comments</td></tr>")


                        End If
                        For Micro As Integer = 0 To dtMicrobio.Rows.Count - 1

                            testContent.Append("<tr><td class='TableData'>" & dtMicrobio.Rows(Micro)("ANC_DESC") & " </td><td class='TableData'>" & dtMicrobio.Rows(Micro)("MRC_SEN1") & "</td>")
                            testContent.Append("<td class='TableData'>" & dtMicrobio.Rows(Micro)("MRC_SEN2") & "</td><td class='TableData'>" & dtMicrobio.Rows(Micro)("MRC_SEN3") & "</td>")
                            testContent.Append("<td class='TableData'>" & dtMicrobio.Rows(Micro)("MRC_SEN4") & "</td><td class='TableData'>" & dtMicrobio.Rows(Micro)("MRC_OPINION") & "</td></tr>")


                        Next
                        If dtMicrobio.Rows.Count > 0 Then
                            testContent.Append("</tbody></table>")
                            testContent.Append("<span style='color:red'>*</span><span> S - Sensitive R - Resistant I - Intermediate MS - Moderately sensitive</span><br />")
                        End If
                        groupbycontent = groupbycontent & testContent.ToString

                    ElseIf DRTest(j).Item("PDC_REPTYPE") = "F" Then
                        groupbycontent = groupbycontent & NIXString(grpby, "")
                        groupbycontent = groupbycontent _
                            & "<table class='SubText' style='height: 15px;'><tr>" _
                            & "<td>Test : <b>" & DRTest(j).Item("PDC_PRINT").ToString & "</b></td>" _
                            & "<td></td>" _
                            & "</table></tr><br/>"

                        ' HtmlAfter stays empty when there is no free-form row or its value is
                        ' null, so only the Test header is printed.
                        HtmlAfter = String.Empty
                        dtFreeFormResult = BLL.GetFreeFormResult(DRTest(j).Item("BMC_SLNO"), DRTest(j).Item("BMC_CNT").ToString)
                        testContent.Clear()
                        testContent.Append("")
                        If dtFreeFormResult.Rows.Count > 0 Then

                            testContent.Append(Categorize(PrevGroup, PGroup, DRTest(j).Item("PGC_DESC"), DRTest(j).Item("BMD_DATE"), DRTest(j).Item("PDC_PRINT")))
                            HtmlAfter = If(IsDBNull(dtFreeFormResult.Rows(0)("FREEFORMRESULT")), "", dtFreeFormResult.Rows(0)("FREEFORMRESULT"))

                            'replace the html tags
                            If Not HtmlAfter.Trim = "" Then
                                ' Free-form text is shown literally. Existing <br /> tags become
                                ' carriage returns, < and > are swapped for placeholder tokens,
                                ' and & is spaced out before NL2BR runs. The tokens become &lt;
                                ' and &gt; only afterwards, so markup produced by NL2BR stays live
                                ' while the stored brackets display as text.
                                HtmlAfter = HtmlAfter.Replace("<br />", vbCr).Replace("<", "@@^^@@@").Replace(">", "##^^###").Replace("&", " & ")
                                HtmlAfter = NL2BR(HtmlAfter)
                                'put the escaped angle brackets back as entities
                                testContent.Append(HtmlAfter.Replace("@@^^@@@", "&lt;").Replace("##^^###", "&gt;"))
                            End If
                        End If
                        groupbycontent = groupbycontent & testContent.ToString

                    ElseIf DRTest(j).Item("PDC_REPTYPE") = "R" Then
                        groupbycontent = groupbycontent & NIXString(grpby, "")


                        ' html is reused here as the buffer for each formatted result, and its
                        ' earlier content is discarded.
                        html = String.Empty
                        dtMultiResult = BLL.GetFormatedFormResult(DRTest(j).Item("BMC_SLNO"), DRTest(j).Item("BMC_CNT").ToString, DRTest(j).Item("pd_code").ToString, DRTest(j).Item("tsc_pdcodesub").ToString)


                        testContent.Clear()
                        testContent.Append("")

                        If dtMultiResult.Rows.Count > 0 Then

                            testContent.Append(Categorize(PrevGroup, PGroup, DRTest(j).Item("PGC_DESC"), DRTest(j).Item("BMD_DATE"), DRTest(j).Item("PDC_PRINT")))

                            ' Each formatted row becomes one block. Its content comes from a file
                            ' or from the Scandata column, is converted according to InHtmlData,
                            ' and is followed by a footer note and any addenda.
                            For Formated As Integer = 0 To dtMultiResult.Rows.Count - 1
                                html = String.Empty
                                ' When the result is held in a file, the path is the stored folder
                                ' and file name joined with a backslash. A missing file gives
                                ' empty content rather than an error, and a null file name leaves
                                ' html empty.
                                If dtMultiResult.Rows(Formated).Item("tsc_resultinfile") = "Y" Then
                                    If Not IsDBNull(dtMultiResult.Rows(Formated).Item("tsc_resultfilename")) Then
                                        Dim sFilePath As String
                                        sFilePath = dtMultiResult.Rows(Formated).Item("tsc_resultfilePATH") & "\" & dtMultiResult.Rows(Formated).Item("tsc_resultfilename")

                                        If File.Exists(sFilePath) Then
                                            html = System.IO.File.ReadAllText(sFilePath)
                                        Else
                                            html = ""
                                        End If
                                        'convert Rtf to Text
                                        If dtMultiResult.Rows(Formated).Item("InHtmlData") = "Y" Then
                                            ' InHtmlData = Y content goes through
                                            ' GetLabResultHtml; other content goes through
                                            ' ConvertRtfToText. Blank content skips conversion in
                                            ' both paths.
                                            If Not html.Trim = "" Then
                                                'rtf to text + keeps html tags
                                                html = GetLabResultHtml(html, True)
                                            End If
                                        Else
                                            If Not html.Trim = "" Then
                                                'convert Rtf to Text
                                                html = ConvertRtfToText(html, True, True)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Without a file, the content comes from the Scandata column
                                    ' (empty when null) and is converted by the same InHtmlData
                                    ' rule.
                                    html = IIf(IsDBNull(dtMultiResult.Rows(Formated).Item("Scandata")), "", dtMultiResult.Rows(Formated).Item("Scandata"))
                                    'convert Rtf to Text
                                    If dtMultiResult.Rows(Formated).Item("InHtmlData") = "Y" Then
                                        If Not html.Trim = "" Then
                                            'rtf to text + keeps html tags
                                            html = GetLabResultHtml(html, True)
                                        End If
                                    Else
                                        If Not html.Trim = "" Then
                                            'convert Rtf to Text
                                            html = ConvertRtfToText(html, True, True)
                                        End If
                                    End If

                                    ' An impression is added only on the Scandata path. For HTML
                                    ' content it is appended as stored. For RTF content it is
                                    ' converted, comment markers are stripped, and its style and
                                    ' body are cut out and recombined.
                                    If Not IsDBNull(dtMultiResult.Rows(Formated)("impression")) Then
                                        If dtMultiResult.Rows(Formated).Item("InHtmlData") = "Y" Then


                                            html = html & "<br/> Impression:" & dtMultiResult.Rows(Formated)("impression").ToString
                                        Else


                                            Dim impression As String = ""
                                            Dim htmlBodyscan As String
                                            Dim htmlBodyScaneData As String
                                            Dim HeadPositionscan As String
                                            Dim bodyStartPositionscan As Integer
                                            Dim bodyEndPositionscan As Integer
                                            Dim HeadLength As Integer
                                            If IsDBNull(dtMultiResult.Rows(Formated).Item("impression")) Then
                                                impression = ""
                                            Else

                                                impression = ConvertRtfToText(dtMultiResult.Rows(Formated).Item("impression"), True, True)
                                                impression = impression.Replace("<!--", "")
                                                impression = impression.Replace("-->", "")
                                                ' Get the entire body of the HTML file
                                                HeadPositionscan = "<body>"
                                                ' The body slice runs from <body> up to the last
                                                ' </body>, and <body> itself is then replaced by a
                                                ' space. For the converted text <style
                                                ' type=x>s</style><body>t</body> this gives a space
                                                ' followed by t. Both markers must be present;
                                                ' IndexOf returning -1 would make Substring fail.
                                                bodyStartPositionscan = impression.IndexOf(HeadPositionscan)
                                                bodyEndPositionscan = impression.LastIndexOf("</body>")
                                                HeadLength = bodyEndPositionscan - bodyStartPositionscan
                                                htmlBodyscan = impression.Substring(bodyStartPositionscan, HeadLength)
                                                htmlBodyscan = htmlBodyscan.Replace(HeadPositionscan, " ")


                                                ' The style slice runs from <style type up to the
                                                ' last </style>, which Substring leaves out, so
                                                ' </style> is added back before the body. The
                                                ' example above becomes <style type=x>s</style>
                                                ' followed by a space and t.
                                                HeadPositionscan = "<style type"
                                                bodyStartPositionscan = impression.IndexOf(HeadPositionscan)
                                                bodyEndPositionscan = impression.LastIndexOf("</style>")
                                                HeadLength = bodyEndPositionscan - bodyStartPositionscan
                                                htmlBodyScaneData = impression.Substring(bodyStartPositionscan, HeadLength)
                                                impression = htmlBodyScaneData & "</style>" & htmlBodyscan
                                                html = html & "<br/> & Impression:" & impression
                                            End If

                                        End If
                                    End If



                                    ' NL2BR runs over the whole Scandata block, impression
                                    ' included; file-based content never reaches this call.
                                    html = NL2BR(html)

                                End If

                                'footer note of formatted free form

                                Dim dtInterpretation As DataTable = (New Cylaza.Sysatro.CAS.Domain.LabResultBLL()).GetInterPretation(dtMultiResult.Rows(Formated).Item("bmc_slno"), dtMultiResult.Rows(Formated).Item("bmc_cnt"), dtMultiResult.Rows(Formated).Item("pd_code"), dtMultiResult.Rows(Formated).Item("pd_code"), "N"c, "Y"c, "N")
                                ' The footer-note lookup uses the formatted row's own sample,
                                ' count and procedure. A non-null interpretation is converted with
                                ' GetLabResultHtml and framed by line breaks.
                                If (dtInterpretation IsNot Nothing AndAlso dtInterpretation.Rows.Count > 0) _
                           AndAlso Not IsDBNull(dtInterpretation.Rows(0)("interepretation")) Then

                                    html = html & "<br/> " & GetLabResultHtml(dtInterpretation.Rows(0)("interepretation").ToString, False) & "<br/> "
                                End If

                                ' Addenda follow the footer note under a plain Addendum: label,
                                ' each entry on its own line.
                                If dtMultiResult.Rows(Formated)("Tsc_Addendumentered") <> "N" Then
                                    html = html & "<br/> " & "Addendum:"
                                    Dim dtAddendumEntry_Formatd = BLL.GetAddendumResultEntry(dtMultiResult.Rows(Formated)("bmc_slno"), dtMultiResult.Rows(Formated)("bmc_cnt"), dtMultiResult.Rows(Formated)("pd_code"), dtMultiResult.Rows(Formated)("tsc_pdcodesub"), "EMR")

                                    For AddFormated As Integer = 0 To dtAddendumEntry_Formatd.Rows.Count - 1
                                        html = html & dtAddendumEntry_Formatd.Rows(AddFormated).Item("Aec_Data") & "<br />"
                                    Next

                                End If
                                ' Each formatted row's block is appended only once all of its
                                ' parts are assembled, keeping the rows in order.
                                testContent.Append(html)
                            Next
                        End If
                        groupbycontent = groupbycontent & testContent.ToString
                    ElseIf DRTest(j).Item("PDC_REPTYPE") = "S" Then
                        groupbycontent = groupbycontent & NIXString(grpby, "")

                        html = String.Empty
                        ' Stool results use only the first returned row, printed as one
                        ' seven-column table.
                        dtMultiResult = BLL.GetStoolTestResult(DRTest(j).Item("BMC_SLNO"), DRTest(j).Item("BMC_CNT").ToString)

                        testContent.Clear()
                        testContent.Append("")
                        If dtMultiResult.Rows.Count > 0 Then
                            testContent.Append(Categorize(PrevGroup, PGroup, DRTest(j).Item("PGC_DESC"), DRTest(j).Item("BMD_DATE"), DRTest(j).Item("PDC_PRINT")))
                            html = html & " <table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"
                            html = html & "   <tr>"
                            html = html & "   <td width='14%' class='TableHead'>PusCells</td>"
                            html = html & "   <td width='14%' class='TableHead'>RBC</td>"
                            html = html & "   <td width='14%' class='TableHead'>OVA</td>"
                            html = html & "   <td width='14%' class='TableHead'>Cyst</td>"
                            html = html & "   <td width='14%' class='TableHead'>Truphozoite</td>"
                            html = html & "   <td width='14%' class='TableHead'>Others</td>"
                            html = html & "   <td class='TableHead'>OccultBlood</td>"
                            html = html & "   </tr>"
                            html = html & "   <tr>"
                            html = html & "   <td width='14%' class='TableData'>" & dtMultiResult.Rows(0)("SRC_PUS") & "</td>"
                            html = html & "   <td width='14%' class='TableData'>" & dtMultiResult.Rows(0)("SRC_RBC") & "</td>"
                            html = html & "   <td width='14%' class='TableData'>" & dtMultiResult.Rows(0)("SRC_OVA") & "</td>"
                            html = html & "   <td width='14%' class='TableData'>" & dtMultiResult.Rows(0)("SRC_CYST") & "</td>"
                            html = html & "   <td width='14%' class='TableData'>" & dtMultiResult.Rows(0)("SRC_TRUPO") & "</td>"
                            html = html & "   <td width='14%' class='TableData'>" & dtMultiResult.Rows(0)("SRC_OTHERS") & "</td>"
                            html = html & "   <td class='TableData'>" & dtMultiResult.Rows(0)("SRC_OCCULT") & "</td>"
                            html = html & "   </tr></tbody>"
                            html = html & "</Table>"
                            testContent.Append(html)
                        End If
                        groupbycontent = groupbycontent & testContent.ToString

                    ElseIf DRTest(j).Item("PDC_REPTYPE") = "Y" Then
                        ' Type Y adds only the NIXString output and no detail block.
                        groupbycontent = groupbycontent & NIXString(grpby, "")

                    ElseIf DRTest(j).Item("PDC_REPTYPE") = "E" Then 'To initialize Semen analysis
                        groupbycontent = groupbycontent & NIXString(grpby, "")

                        html = String.Empty
                        ' Semen analysis prints physical-examination fields, a first-hour and
                        ' second-hour motility table, a morphology table and a general microscopic
                        ' table, all from the first returned row.
                        dtMultiResult = BLL.GetSemenAnalysis(DRTest(j).Item("BMC_SLNO"), DRTest(j).Item("BMC_CNT").ToString)

                        testContent.Clear()
                        testContent.Append("")
                        If dtMultiResult.Rows.Count > 0 Then

                            '=================Physical Examination=================
                            testContent.Append(Categorize(PrevGroup, PGroup, DRTest(j).Item("PGC_DESC"), DRTest(j).Item("BMD_DATE"), DRTest(j).Item("PDC_PRINT")))
                            testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>Physical Examination</b></h4>")
                            testContent.Append("<div class='ReportHeader'>Colour:</div>" _
                                                & dtMultiResult.Rows(0)("COLOUR") _
                                                & "<br />")
                            testContent.Append("<div class='ReportHeader'>Volume:</div>" _
                                                & dtMultiResult.Rows(0)("VOLUME") _
                                                & "<br />")
                            testContent.Append("<div class='ReportHeader'>Reaction:</div>" _
                                                & dtMultiResult.Rows(0)("REACTION") _
                                                & "<br />")
                            testContent.Append("<div class='ReportHeader'>Odour:</div>" _
                                                & dtMultiResult.Rows(0)("ODOUR") _
                                                & "<br />")
                            testContent.Append("<div class='ReportHeader'>Liquifaction:</div>" _
                                                & dtMultiResult.Rows(0)("LIQUIFICATION") _
                                                & "<br />")

                            testContent.Append("<div class='ReportHeader'>Viscosity:</div>" _
                                                & dtMultiResult.Rows(0)("VISCOSITY") _
                                                & "<br />")
                            testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>Microscopic Examination</b></h4>")
                            html = html & " <table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"
                            html = html & "   <tr>"
                            html = html & "   <td width='20%' class='TableHead' ></td>"
                            html = html & "   <td width='25%' class='TableHead' align='right'>First Hr.</td>"
                            html = html & "   <td width='25%' class='TableHead'align='right'>Second Hr.</td>"
                            html = html & "   </tr>"
                            html = html & ""
                            html = html & "   <tr>"
                            html = html & "   <td width='20%' class='TableData'  >Actively Motile</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("ACT_MOTLE_FIRST") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("ACT_MOTLE_SECOND") & "</td>"
                            html = html & "   </tr><tr>"
                            html = html & "   <td width='20%' class='TableData'  >Sluggishly Motile</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("SLUG_MOTLE_FIRST") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("SLUG_MOTLE_SECOND") & "</td>"
                            html = html & "   </tr><tr>"
                            html = html & "   <td width='20%' class='TableData'  >Non-Motile</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("NON_MOTLE_FIRST") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("NON_MOTLE_SECOND") & "</td>"
                            html = html & "   </tr></tbody>"
                            html = html & "</table>"
                            testContent.Append(html)

                            html = ""
                            '=================Sperm Morphology=================
                            testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>Sperm Morphology</b></h4>")
                            html = html & " <table class='TableData  TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"
                            html = html & "   <tr>"
                            html = html & "   <td width='20%' class='TableHead' >Sperm Morphology</td>"
                            ' In the morphology table the normal, oval, round, abnormal and double
                            ' values sit in the right column and the head and tail defects in the
                            ' middle, so each row fills exactly one of the two value cells.
                            html = html & "   <td width='50%' class='TableHead' colspan='2' align='right'>Referencial Range</td>"
                            html = html & "   </tr>"
                            html = html & ""
                            html = html & "   <tr><td width='20%' class='TableData'  >Normal Forms</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("NORMAL_FORMS") & "</td></tr>"
                            html = html & "   <tr><td width='20%' class='TableData'  >Oval</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("SAC_OVAL").ToString & "</td></tr>"
                            html = html & "   <tr><td width='20%' class='TableData'  >Round</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("SAC_ROUND").ToString & "</td></tr>"

                            html = html & "   <tr><td width='20%' class='TableData'  >Abnormal Forms</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("ABNORMAL_FORMS") & "</td></tr>"

                            html = html & "   <tr><td width='20%' class='TableData'  >Double</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("SAC_DOUBLE").ToString & "</td></tr>"

                            html = html & "   <tr><td width='20%' class='TableData'  >Giant Head</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("GIANT_HEAD") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td></tr>"
                            html = html & "   <tr><td width='20%' class='TableData'  >Tapering</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("SAC_TAPERING").ToString & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td></tr>"
                            html = html & "   <tr><td width='20%' class='TableData'  >Micro Head</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("MICRO_HEAD") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td></tr>"

                            html = html & "   <tr><td width='20%' class='TableData'  >Double Head</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("DOUBLE_HEAD") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td></tr>"

                            html = html & "   <tr><td width='20%' class='TableData'  >Rudimentary</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("SAC_RUDIMENTARY").ToString & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td></tr>"

                            html = html & "   <tr><td width='20%' class='TableData'  >Long Neck</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("LONG_NECK") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td></tr>"

                            html = html & "   <tr><td width='20%' class='TableData'  >Long & Bifid Tail</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("LONG_BIFID_TAIL") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td>"
                            html = html & "   </tr></tbody>"
                            html = html & "</table>"

                            testContent.Append(html)

                            '=================General Microscopic Examination=================
                            testContent.Append("<h4 class='TableHead' style='text-align:center;padding-top:5px;padding-bottom:5px;' ><b>General Microscopic Examination</b></h4>")

                            html = ""
                            html = html & " <table class='TableData  TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"
                            html = html & ""
                            html = html & "   <tr>"
                            html = html & "   <td width='20%' class='TableData'  >Pus Cells</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("PUS_CELLS") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("PUC_CELLS_UNIT") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("PUC_CELLS_NORMAL") & "</td></tr>"

                            html = html & "   <tr><td width='20%' class='TableData' >RBCs</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("RBCS") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("RBCS_UNIT") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("RBCS_NORMAL") & "</td></tr>"

                            html = html & "   <tr><td width='20%' class='TableData'  >Parasites</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("PARASITES") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("PARASITES_UNIT") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("PARASITES_NORMAL") & "</td></tr>"

                            html = html & "   <tr><td width='20%' class='TableData'  >Epithelial Cells</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("EPITH_CELLS") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("EPITH_CELLS_UNIT") & "</td>"
                            ' Normal ranges in this table may hold comparison signs, so < and >
                            ' are escaped: a stored <5 is emitted as &lt;5 and displays as <5.
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("EPITH_CELLS_NORMAL").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td></tr>"


                            html = html & "   <tr><td width='20%' class='TableData'  >Immature Cells</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("IMMATURE_CELLS") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td></tr>"

                            html = html & "   <tr><td width='20%' class='TableData'  >Approx. Sperm Count</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("APPROX_SPERM") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("APRX_SPERM_UNIT") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("APRX_SPERM_NORMAL").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td></tr>"

                            html = html & "   <tr><td width='20%' class='TableData'  >Absolute Sperm Count</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("ABS_SPERM_COUNT") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("ABS_SPERM_UNIT") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("ABS_SPERM_NORMAL").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td></tr>"

                            html = html & "   <tr><td width='20%' class='TableData' >Fructose Estimation</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("FRUCT_ESTIMATION") & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("FRUCT_ESTIMATION_NORMAL") & "</td>"
                            html = html & "   </tr>"
                            html = html & "   <tr><td width='20%' class='TableData' >Sperm Agglutination</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("SAC_SPERMAUG").ToString & "</td>"
                            html = html & "   <td width='25%' class='TableData' align='right' ></td>"
                            html = html & "   <td width='25%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("SAC_SPERMAUGNORMAL").ToString & "</td>"
                            html = html & "   </tr></tbody>"
                            html = html & "</table>"

                            testContent.Append(html)

                        End If
                        groupbycontent = groupbycontent & testContent.ToString
                        'To initialize End-----
                    ElseIf DRTest(j).Item("PDC_REPTYPE") = "U" Then ' to initialize urine micro Result
                        groupbycontent = groupbycontent & NIXString(grpby, "")

                        html = String.Empty
                        ' Urine microscopy prints the first returned row as one seven-column
                        ' table, remarks included.
                        dtMultiResult = BLL.GetUrineMicroResult(DRTest(j).Item("BMC_SLNO"), DRTest(j).Item("BMC_CNT").ToString)

                        testContent.Clear()
                        testContent.Append("")
                        If dtMultiResult.Rows.Count > 0 Then

                            '=================Urine Microscopic=================
                            testContent.Append(Categorize(PrevGroup, PGroup, DRTest(j).Item("PGC_DESC"), DRTest(j).Item("BMD_DATE"), DRTest(j).Item("PDC_PRINT")))
                            html = html & " <table class='TableData FS11 TableDataHover' width='100%' border='0' cellspacing='0' cellpadding='5' bgcolor='#FFFFFF'><tbody>"
                            html = html & "   <tr>"
                            html = html & "   <td width='15%' class='TableHead' align='right'>Pus Cells</td>"
                            html = html & "   <td width='15%' class='TableHead'align='right'>RBC</td>"
                            html = html & "   <td width='15%' class='TableHead'align='right'>Epith</td>"
                            html = html & "   <td width='15%' class='TableHead'align='right'>Crystal</td>"
                            html = html & "   <td width='15%' class='TableHead'align='right'>Cast</td>"
                            html = html & "   <td width='15%' class='TableHead'align='right'>Parasite</td>"
                            html = html & "   <td  class='TableHead'>Remarks</td>"
                            html = html & "   </tr>"
                            html = html & "   <tr>"
                            html = html & "   <td width='15%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("URC_PUS") & "</td>"
                            html = html & "   <td width='15%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("URC_RBC") & "</td>"
                            html = html & "   <td width='15%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("URC_EPITH") & "</td>"
                            html = html & "   <td width='15%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("URC_CRYSTAL") & "</td>"
                            html = html & "   <td width='15%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("URC_CAST") & "</td>"
                            html = html & "   <td width='15%' class='TableData' align='right' >" & dtMultiResult.Rows(0)("URC_PARASITE") & "</td>"
                            html = html & "   <td  class='TableData'>" & dtMultiResult.Rows(0)("remarks") & "</td>"
                            html = html & "   </tr></tbody>"
                            html = html & "</Table>"
                            testContent.Append(html)

                        End If
                        groupbycontent = groupbycontent & testContent.ToString
                    End If
                    ' Previous-row state is updated only for rows that reach this point. Rows
                    ' rejected by the whitelist do not change it, so the next row is compared with
                    ' the last handled row.
                    PrevGroup = PGroup
                    PrevSlNo = CGN
                    PrevViewtype = Specimen
                Next
            End If
        End If
        ' A final NIXString call with the last row's report type follows the loop, like the call
        ' made before each new block. It also runs when no rows were handled, with grpby still 0.
        groupbycontent = groupbycontent & NIXString(grpby,
                        Specimen)
        ' The legend for the provisional badge and the restricted icon is added once, and only
        ' when at least one provisional row was seen.
        If checkrp = True Then
            groupbycontent = groupbycontent &
         "<div id='DivLegend' style='text-align:Left;color: black;background-color: white;padding: 5px;float: left; '>" &
         "<span style='display:inline-block;width:138px;background-color:rgb(215, 235, 250);padding: 4px 4px 6px 5px;border-left: 8px solid rgb(153, 198, 231);" &
         "border-bottom-left-radius: 10px;border-right: 8px solid rgb(153, 198, 231);border-top-right-radius: 10px;'><span class='Provisional' title='Provisional Result'>P</span>- Provisional Result" &
         "</span>" &
         "<span style='display:inline-block;width:134px;padding: 1px 4px 6px 5px;;border-left: 8px solid rgb(153, 198, 231);border-bottom-left-radius: 10px;border-bottom: 1px solid rgb(153, 198, 231);" &
         "border-top: 1px solid rgb(153, 198, 231);border-right: 1px solid rgb(153, 198, 231);border-right: 8px solid rgb(153, 198, 231);border-top-right-radius: 10px;'><img src='../img/hidden.png' alt='' />- Restricted Result" &
         "</span>" &
         "</div><br /><br /><br />"
        End If
        Return groupbycontent
    End Function

End Class
