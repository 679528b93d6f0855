' Builds the physiotherapy print preview for this page. It reads an HTML slip template, replaces
' its bracketed placeholders with request values and HTML-encoded data from PhysiotherapyBLL, and
' assigns the finished markup to PrintAreaDiv. LoadPhysioTherapyResultPreview shows the results of
' a single note date. LoadPhysioTherapyPreviousResult lists every note in a date range, each under
' its own heading. Both share the same template, reference-doctor, diagnosis and treatment steps,
' and each blanks the placeholders that only the other layout fills. Exceptions are logged and
' swallowed, leaving the print area as it was.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Web
Imports Cylaza.Sysatro.CAS.Domain

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "Physiotherapy Preview"

    ''' <summary>
    ''' Renders the results of one physiotherapy note, using the request values PhysioCode, PT_NO,
    ''' Resultdate, phycnt and SessionDesc. The start date, duration, requested date and requested
    ''' doctor placeholders belong to the range layout, so they are blanked here.
    ''' </summary>
    Private Sub LoadPhysioTherapyResultPreview()
        Dim phBLL As New PhysiotherapyBLL
        Dim dtResult As New DataTable
        Dim genFun As New GenFunction
        Dim dtHospInfo As New DataTable
        Dim strPreviewContent As String = "" 'Variable for store the complete html content
        Dim reader As StreamReader
        Dim i As Integer
        Dim strPT_DISCHARGE_DIETS, strPT_OPIOD_DRUGS, strOrderNo As String
        strPT_DISCHARGE_DIETS = "" : strPT_OPIOD_DRUGS = "" : strOrderNo = ""
        Dim strResult As New StringBuilder
        strResult.Append("")
        ' Serial number shown in the first column. It starts at 1 and goes up once per result row.
        i = 1
        Try
            spTitle.InnerText = ""
            divtitle.Visible = False
            ' MapPath("~") is the application root, so the template is read from
            ' html\PhysioResultSlip.html under it. If the file is missing, OpenText throws and
            ' control goes to the Catch block, so no preview is shown.
            Dim strPath As String = String.Concat(Server.MapPath("~"), "\", "html\")
            Dim template As New FileInfo(strPath & "PhysioResultSlip.html")
            reader = template.OpenText()

            ' The whole template is HTML-decoded before any substitution. Values inserted later
            ' are encoded one by one, so this decoding never applies to data.
            strPreviewContent = Server.HtmlDecode(reader.ReadToEnd)
            reader.Close()
            ' Hospital and patient details are handed the template before the
            ' physiotherapy-specific replacements below.
            genFun.HospitalInformation(strPreviewContent, "")

            PatientDetails(strPreviewContent)


            ' Only the first row is used. The "Reference Doctor" caption appears only when
            ' doc_name is not null, and the qualification is added after a comma. For example,
            ' name N with qualification Q gives ": Dr.N,Q". In every other case both caption and
            ' value are blanked, so no bare label is left.
            Dim dtDocPhy As DataTable = phBLL.GetPhyDocName(Request("PhysioCode"), Request("PT_NO"))
            If dtDocPhy IsNot Nothing AndAlso dtDocPhy.Rows.Count > 0 Then
                If Not IsDBNull(dtDocPhy.Rows(0).Item("doc_name")) Then

                    strPreviewContent = strPreviewContent.Replace("[CAPREFDOCTOR]", "Reference Doctor")
                    Dim strPhyDocName As String = ": Dr." & HttpUtility.HtmlEncode(dtDocPhy.Rows(0).Item("doc_name").ToString())
                    If Not IsDBNull(dtDocPhy.Rows(0).Item("DOC_QUAL")) Then
                        strPhyDocName = strPhyDocName & "," & HttpUtility.HtmlEncode(dtDocPhy.Rows(0).Item("DOC_QUAL").ToString())

                    End If
                    strPreviewContent = strPreviewContent.Replace("[REFDOCTOR]", strPhyDocName)
                Else
                    strPreviewContent = strPreviewContent.Replace("[CAPREFDOCTOR]", String.Empty)
                    strPreviewContent = strPreviewContent.Replace("[REFDOCTOR]", String.Empty)
                End If
            Else
                strPreviewContent = strPreviewContent.Replace("[CAPREFDOCTOR]", String.Empty)
                strPreviewContent = strPreviewContent.Replace("[REFDOCTOR]", String.Empty)
            End If

            Dim strPhyDate As String = ""
            Dim phyResultdate As Date
            ' In VB a missing parameter compares equal to "", so a missing or empty Resultdate
            ' skips the conversion. phyResultdate then keeps Date's default value, which is passed
            ' to the query and printed in [ResultDate].
            If Not Request("Resultdate") = "" Then
                genFun.ConvertToDate(Request("Resultdate"), phyResultdate, "dd/MM/yyyy")
            End If

            ' The rows are keyed by PhysioCode, the parsed note date and phycnt, with the literal
            ' "rpt" as the last argument, just as the range layout passes it.
            dtResult = phBLL.LoadPhysioresult(Request("PhysioCode"), phyResultdate, Request("phycnt"), "rpt")
            ' With no rows, strResult holds only the initial "", so [Details] is replaced by
            ' nothing.
            If dtResult IsNot Nothing AndAlso dtResult.Rows.Count > 0 Then
                ' The header cells are written in the same order as the six data cells emitted for
                ' each row below.
                strResult.AppendLine("<div style='border-style: double;'>")

                strResult.AppendLine("<table class='TableData' style='width:100%;'>")
                strResult.AppendLine("<tr>")
                strResult.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger; width:1%; padding: 5px;'> Sl.No</td>")
                strResult.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger; width:10%; padding: 5px;'>Procedure</td>")
                strResult.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger; width:10%; padding: 5px;'> Machine</td>")
                strResult.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger; width:35%; padding: 5px;'> Note</td>")
                strResult.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger; width:35%; padding: 5px;'> Advice</td>")
                strResult.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger; width:10%; padding: 5px;'> Physiotherapists</td>")
                strResult.AppendLine("</tr>")

                ' Each row emits exactly six cells. A null column still yields an empty cell, so
                ' the columns stay aligned with the header.
                For Each dr As DataRow In dtResult.Rows
                    strResult.AppendLine("<tr>")
                    strResult.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;vertical-align: top; padding: 5px;'>" & i & "</td>")
                    'Procedure name
                    If Not IsDBNull(dr("Procedure")) Then
                        ' white-space:pre-wrap keeps the line breaks of free text in the cell. The
                        ' text is encoded first, so any markup it holds shows as text.
                        strResult.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top; padding: 5px;'>" & HttpUtility.HtmlEncode(dr("Procedure").ToString()) & "</td>")
                    Else
                        strResult.AppendLine("<td class='TableData'></td>")
                    End If

                    'Machine
                    If Not IsDBNull(dr("Machine")) Then

                        Dim CommonVisitarray() As String
                        Dim AddRoom As New System.Text.StringBuilder
                        ' Machine holds a comma-separated list, and each entry is encoded and
                        ' followed by its own break. For example, "A,B" becomes "A<br />B<br />",
                        ' with a trailing break. Entries are not trimmed, so "A, B" keeps the
                        ' leading space of " B".
                        CommonVisitarray = dr("Machine").ToString().Split(New Char() {","c})
                        If CommonVisitarray.Length > 0 Then
                            For k As Integer = 0 To CommonVisitarray.Count - 1
                                AddRoom.AppendLine(HttpUtility.HtmlEncode(CommonVisitarray(k).ToString()))
                                AddRoom.AppendLine("<br />")

                            Next
                        End If
                        strResult.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; vertical-align: top; padding: 5px;'>" & AddRoom.ToString & "</td>")
                    Else
                        strResult.AppendLine("<td class='TableData'></td>")
                    End If
                    'Result
                    If Not IsDBNull(dr("Result")) Then
                        ' The Result column is shown under the "Note" heading.
                        strResult.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top; padding: 5px;'>" & HttpUtility.HtmlEncode(dr("Result").ToString()) & "</td>")
                    Else
                        strResult.AppendLine("<td class='TableData'></td>")
                    End If
                    'Advice
                    If Not IsDBNull(dr("Advice")) Then
                        strResult.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top; padding: 5px;'>" & HttpUtility.HtmlEncode(dr("Advice").ToString()) & "</td>")
                    Else
                        strResult.AppendLine("<td class='TableData'></td>")
                    End If
                    'Doctor Name

                    If Not IsDBNull(dr("DoctorName")) Then
                        Dim strPhyDocName As New System.Text.StringBuilder
                        Dim DocNamearray() As String
                        ' Same splitting as Machine: one encoded physiotherapist name per line,
                        ' split on commas.
                        DocNamearray = dr("DoctorName").ToString().Split(New Char() {","c})
                        If DocNamearray.Length > 0 Then
                            For k As Integer = 0 To DocNamearray.Count - 1
                                strPhyDocName.AppendLine(HttpUtility.HtmlEncode(DocNamearray(k).ToString()))
                                strPhyDocName.AppendLine("<br />")

                            Next
                        End If
                        strResult.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; vertical-align: top; padding: 5px;'>" & strPhyDocName.ToString() & "</td>")
                    Else
                        strResult.AppendLine("<td class='TableData'></td>")
                    End If

                    strResult.AppendLine("</tr>")
                    i += 1
                Next

                strResult.AppendLine("</tr>")
                strResult.AppendLine("</table>")
                strResult.AppendLine("</div>")
            End If
            ' String.Replace swaps every occurrence of the placeholder, not just the first.
            strPreviewContent = strPreviewContent.Replace("[Details]", strResult.ToString)
            ' strResult is reused as a scratch buffer for each section. Clearing it between
            ' sections keeps the previous section's markup out of the next placeholder.
            strResult.Clear()
            strPreviewContent = strPreviewContent.Replace("[capResultDate]", "Note Date")
            ' InvariantCulture keeps the slashes of "dd/MM/yyyy" whatever the server culture.
            ' AppendLine also adds a trailing newline to the value.
            strResult.AppendLine(phyResultdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            strPreviewContent = strPreviewContent.Replace("[ResultDate]", String.Concat(":", strResult.ToString))
            strResult.Clear()
            ' Comparing to Nothing also treats an empty string as absent, so the "Session :"
            ' caption is written only when there is a value to follow it.
            If Not Request("SessionDesc") = Nothing Then
                strResult.AppendLine("Session :")
                strPreviewContent = strPreviewContent.Replace("[CapSession]", strResult.ToString)
                strPreviewContent = strPreviewContent.Replace("[Session]", HttpUtility.HtmlEncode(Request("SessionDesc").ToString))
            Else
                strPreviewContent = strPreviewContent.Replace("[CapSession]", String.Empty)
                strPreviewContent = strPreviewContent.Replace("[Session]", String.Empty)

            End If
            ' This layout shows a single note date, so the range-only header placeholders are
            ' removed.
            strPreviewContent = strPreviewContent.Replace("[capStartDate]", String.Empty)
            strPreviewContent = strPreviewContent.Replace("[StartDate]", String.Empty)
            strPreviewContent = strPreviewContent.Replace("[capDuration]", String.Empty)
            strPreviewContent = strPreviewContent.Replace("[Duration]", String.Empty)
            strPreviewContent = strPreviewContent.Replace("[CAPREQDATE]", String.Empty)
            strPreviewContent = strPreviewContent.Replace("[REQDATE]", String.Empty)
            strPreviewContent = strPreviewContent.Replace("[CAPREQDOCTOR]", String.Empty)
            strPreviewContent = strPreviewContent.Replace("[REQDOCTOR]", String.Empty)
            strPreviewContent = strPreviewContent.Replace("[DiagRemark]", String.Empty)
            strResult.Clear()
            Dim strDiag As New System.Text.StringBuilder

            ' Diagnoses are rendered as a two-column table of description and remark. The first
            ' row carries ": " to follow the caption, and later rows are indented with
            ' non-breaking spaces instead.
            Dim dtdiagnosis As DataTable = phBLL.GetPhysioTherapyDiagnosis(Request("PhysioCode"))
            If dtdiagnosis IsNot Nothing AndAlso dtdiagnosis.Rows.Count > 0 Then
                strResult.AppendLine("<table style='width: 100%;'>")
                Dim count As Integer = 0
                For Each dr As DataRow In dtdiagnosis.Rows
                    strResult.AppendLine("<tr style='height: 25px;' >")
                    ' count goes up even when DIAG_DESC is null, and that row is left as an empty
                    ' <tr>. If the first row has no description, no row gets the colon.
                    If count = 0 Then

                        If Not IsDBNull(dr("DIAG_DESC")) Then
                            strResult.AppendLine("<td valign='top' style='width: 60%;'> : " & HttpUtility.HtmlEncode(dr("DIAG_DESC").ToString) & "</td>")
                            ' PDC_REMARKS is not null-checked. DBNull's ToString is an empty
                            ' string, so a null remark gives an empty cell.
                            strResult.AppendLine("<td style='width: 40%;'>" & HttpUtility.HtmlEncode(dr("PDC_REMARKS").ToString) & "</td>")
                        End If
                    Else
                        If Not IsDBNull(dr("DIAG_DESC")) Then
                            strResult.AppendLine("<td valign='top' style='width: 60%;'>&nbsp &nbsp" & HttpUtility.HtmlEncode(dr("DIAG_DESC").ToString) & "</td>")
                            strResult.AppendLine("<td style='width: 40%;'>" & HttpUtility.HtmlEncode(dr("PDC_REMARKS").ToString) & "</td>")
                        End If
                    End If
                    strResult.AppendLine("</tr>")
                    count = count + 1
                Next
                strResult.AppendLine("</table>")
                strPreviewContent = strPreviewContent.Replace("[Diagnosis]", strResult.ToString())

            Else
                strPreviewContent = strPreviewContent.Replace("[Diagnosis]", String.Empty)
            End If
            strResult.Clear()

            ' Only the first row's TREATMENT is used, prefixed with a colon. A null treatment
            ' leaves just ":".
            Dim dtdocNote As DataTable = phBLL.Physiotherapy(Request("PhysioCode"))
            If dtdocNote IsNot Nothing AndAlso dtdocNote.Rows.Count > 0 Then
                strResult.AppendLine(String.Concat(":", HttpUtility.HtmlEncode(dtdocNote.Rows(0).Item("TREATMENT").ToString)))
                strPreviewContent = strPreviewContent.Replace("[Treatment]", strResult.ToString)
            Else
                strPreviewContent = strPreviewContent.Replace("[Treatment]", String.Empty)
            End If

            ' This assignment is the last step in the Try block. An exception anywhere earlier
            ' leaves PrintAreaDiv unchanged.
            PrintAreaDiv.InnerHtml = strPreviewContent

        Catch ex As Exception
            ' The log entry records the method name, the message and the raw URL. The exception is
            ' not rethrown, so the page still renders, just without a preview.
            Dim logFun As New GenFunction
            logFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    'Physiotherpy
    Private Sub LoadPhysioTherapyPreviousResult()
        ' Lists every physiotherapy note for PT_NO between FromDate and ToDate. Each note gets its
        ' own heading and result table. Start date, duration, requested date and requested doctor
        ' are taken from the first returned row only.
        Dim phBLL As New PhysiotherapyBLL
        Dim dtResult As New DataTable
        Dim dtPreviousResultDates As New DataTable
        Dim genFun As New GenFunction
        Dim dtHospInfo As New DataTable
        Dim strPreviewContent As String = "" 'Variable for store the complete html content
        Dim reader As StreamReader
        Dim i As Integer
        Dim strPT_DISCHARGE_DIETS, strPT_OPIOD_DRUGS, strOrderNo As String
        strPT_DISCHARGE_DIETS = "" : strPT_OPIOD_DRUGS = "" : strOrderNo = ""
        Dim strResult As New StringBuilder
        strResult.Append("")
        ' i is never reset per note date, so numbering runs on across tables. For example, two
        ' rows on the first date are numbered 1 and 2, and the next date's rows start at 3.
        i = 1
        Try
            spTitle.InnerText = ""
            divtitle.Visible = False
            Dim strPath As String = String.Concat(Server.MapPath("~"), "\", "html\")
            Dim template As New FileInfo(strPath & "PhysioResultSlip.html")
            reader = template.OpenText()
            ' Same template as the single-result layout, but a different set of placeholders is
            ' filled below.
            strPreviewContent = Server.HtmlDecode(reader.ReadToEnd)
            reader.Close()

            genFun.HospitalInformation(strPreviewContent, "")
            PatientDetails(strPreviewContent)

            ' Identical reference-doctor handling to the single-result preview: first row only,
            ' qualification after a comma, caption blanked without a name.
            Dim dtDocPhy As DataTable = phBLL.GetPhyDocName(Request("PhysioCode"), Request("PT_NO"))
            If dtDocPhy IsNot Nothing AndAlso dtDocPhy.Rows.Count > 0 Then
                If Not IsDBNull(dtDocPhy.Rows(0).Item("doc_name")) Then

                    strPreviewContent = strPreviewContent.Replace("[CAPREFDOCTOR]", "Reference Doctor")
                    Dim strPhyDocName As String = ": Dr." & HttpUtility.HtmlEncode(dtDocPhy.Rows(0).Item("doc_name").ToString())
                    If Not IsDBNull(dtDocPhy.Rows(0).Item("DOC_QUAL")) Then
                        strPhyDocName = strPhyDocName & "," & HttpUtility.HtmlEncode(dtDocPhy.Rows(0).Item("DOC_QUAL").ToString())

                    End If
                    strPreviewContent = strPreviewContent.Replace("[REFDOCTOR]", strPhyDocName)
                Else
                    strPreviewContent = strPreviewContent.Replace("[CAPREFDOCTOR]", String.Empty)
                    strPreviewContent = strPreviewContent.Replace("[REFDOCTOR]", String.Empty)
                End If
            Else
                strPreviewContent = strPreviewContent.Replace("[CAPREFDOCTOR]", String.Empty)
                strPreviewContent = strPreviewContent.Replace("[REFDOCTOR]", String.Empty)
            End If
            Dim strPhyFDate As String
            Dim FDate As Date

            Dim strPhyTDate As String
            Dim TDate As Date
            ' Both range bounds are parsed as dd/MM/yyyy. Unlike Resultdate in the other method,
            ' they are not checked for emptiness first.
            strPhyFDate = Request("FromDate")
            strPhyTDate = Request("ToDate")
            genFun.ConvertToDate(strPhyFDate, FDate, "dd/MM/yyyy")
            genFun.ConvertToDate(strPhyTDate, TDate, "dd/MM/yyyy")
            ' Each returned row is one note. The columns read below are startdate, reqdate,
            ' duration, DOC_NAME, DOC_QUAL, PHY_RESULTDATE, PSC_DESC, PHYSIOCODE and PHYCNT.
            dtPreviousResultDates = phBLL.GetPreviousResults(Request("PT_NO"), FDate, TDate)
            If dtPreviousResultDates IsNot Nothing AndAlso dtPreviousResultDates.Rows.Count > 0 Then
                Dim ReqDate, StrResultDate, StartDt As String
                Dim RDate, StDate As Date
                Dim dr As DataRow
                Dim NoteDate As Date
                ' The first row's startdate is formatted with the invariant culture and then
                ' parsed back into a Date. CDate on a null value throws, which sends control to
                ' the Catch block, so no preview is shown.
                StartDt = CDate(dtPreviousResultDates.Rows(0).Item("startdate")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                genFun.ConvertToDate(StartDt, StDate, "dd/MM/yyyy")
                ReqDate = CDate(dtPreviousResultDates.Rows(0).Item("reqdate")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                genFun.ConvertToDate(ReqDate, RDate, "dd/MM/yyyy")
                strPreviewContent = strPreviewContent.Replace("[capStartDate]", "Start Date")
                strPreviewContent = strPreviewContent.Replace("[StartDate]", String.Concat(":  ", genFun.GetDateString(StDate, "dd/MM/yyyy")))
                ' The caption is written only when duration has a value. For example, a duration
                ' of 5 prints ":  5  Day(s)".
                If Not IsDBNull(dtPreviousResultDates.Rows(0).Item("duration")) Then
                    strPreviewContent = strPreviewContent.Replace("[capDuration]", "Duration")
                    strPreviewContent = strPreviewContent.Replace("[Duration]", ":  " & HttpUtility.HtmlEncode(dtPreviousResultDates.Rows(0).Item("duration").ToString()) & "  Day(s)")
                Else
                    strPreviewContent = strPreviewContent.Replace("[capDuration]", String.Empty)
                    strPreviewContent = strPreviewContent.Replace("[Duration]", String.Empty)
                End If
                strPreviewContent = strPreviewContent.Replace("[CAPREQDATE]", "Requested Date:")
                strPreviewContent = strPreviewContent.Replace("[REQDATE]", String.Concat(" : ", genFun.GetDateString(RDate, "dd/MM/yyyy")))
                strPreviewContent = strPreviewContent.Replace("[CAPREQDOCTOR]", "Requested Doctor:")
                ' The requesting doctor is built as the name plus ",qualification" when DOC_QUAL
                ' is present. The whole string is encoded once, so name N with qualification Q
                ' prints " : Dr. N,Q".
                Dim ReqDoctor As String = dtPreviousResultDates.Rows(0).Item("DOC_NAME") & IIf(IsDBNull(dtPreviousResultDates.Rows(0).Item("DOC_QUAL")), "", "," & dtPreviousResultDates.Rows(0).Item("DOC_QUAL"))
                strPreviewContent = strPreviewContent.Replace("[REQDOCTOR]", " : Dr. " & HttpUtility.HtmlEncode(ReqDoctor))
                ' For each note, the loop writes a date heading and an optional session line. It
                ' then fetches that note's results with the row's own PHYSIOCODE and PHYCNT, while
                ' diagnosis and treatment below still use the request's PhysioCode.
                For Each dr In dtPreviousResultDates.Rows
                    ' The heading date goes from the value to a string, back to a Date, and then
                    ' to a dd/MM/yyyy string for display.
                    StrResultDate = genFun.GetDateString(dr("PHY_RESULTDATE"), "dd/MM/yyyy")
                    genFun.ConvertToDate(StrResultDate, NoteDate, "dd/MM/yyyy")
                    strResult.AppendLine("<div><br/><b>Physiotherapy Note Date : " & genFun.GetDateString(NoteDate, "dd/MM/yyyy") & "</b>")
                    If Not IsDBNull(dr("PSC_DESC")) Then
                        strResult.AppendLine(String.Concat("<br/> <br/> Session :", HttpUtility.HtmlEncode(dr("PSC_DESC").ToString), "<br/>"))
                    End If
                    strResult.AppendLine("</div>")
                    Dim dtResultDate As Date
                    Dim dtResultDate1 As String
                    ' The query date is derived separately with CDate and the invariant format,
                    ' then parsed into the Date passed to LoadPhysioresult.
                    dtResultDate1 = CDate(dr("PHY_RESULTDATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    genFun.ConvertToDate(dtResultDate1, dtResultDate, "dd/MM/yyyy")
                    dtResult = phBLL.LoadPhysioresult(dr("PHYSIOCODE"), dtResultDate, dr("PHYCNT"), "rpt")
                    ' A note whose query returns no rows keeps its heading but gets no table.
                    If dtResult IsNot Nothing AndAlso dtResult.Rows.Count > 0 Then
                        ' The groove border and per-cell widths (3, 20, 17, 20, 20 and 20 percent,
                        ' totalling 100) set this layout apart from the single-result table.
                        strResult.AppendLine("<div style='border-style: groove;'>")

                        strResult.AppendLine("<table class='TableData' style='width:100%;' cellpadding='2' cellspacing='2'>")
                        strResult.AppendLine("<tr>")
                        strResult.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;width:3%;'> Sl.No</td>")
                        strResult.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;width:20%;text-align:justify;'>Procedure</td>")
                        strResult.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;width:17%;text-align:justify;'> Machine</td>")
                        strResult.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;width:20%;text-align:justify;'> Note</td>")
                        strResult.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;width:20%;text-align:justify;'> Advice</td>")
                        strResult.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;width:20%;text-align:justify;'> Physiotherapist</td>")
                        strResult.AppendLine("</tr>")

                        For Each drPhy As DataRow In dtResult.Rows
                            strResult.AppendLine("<tr>")
                            strResult.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;vertical-align: top;;width:3%;'>" & i & "</td>")
                            'Procedure name

                            If Not IsDBNull(drPhy("Procedure")) Then
                                strResult.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify;width:20%; white-space:pre-wrap;vertical-align: top;'>" & HttpUtility.HtmlEncode(drPhy("Procedure").ToString()) & "</td>")
                            Else
                                ' Empty cells keep their width here, so the column widths still
                                ' add up when a value is null.
                                strResult.AppendLine("<td class='TableData' style='width:20%;'></td>")
                            End If

                            'Machine
                            If Not IsDBNull(drPhy("Machine")) Then

                                Dim CommonVisitarray() As String
                                Dim AddRoom As New System.Text.StringBuilder
                                CommonVisitarray = drPhy("Machine").ToString().Split(New Char() {","c})
                                If CommonVisitarray.Length > 0 Then
                                    For k As Integer = 0 To CommonVisitarray.Count - 1
                                        AddRoom.AppendLine(HttpUtility.HtmlEncode(CommonVisitarray(k).ToString()))
                                        AddRoom.AppendLine("<br />")

                                    Next
                                End If
                                strResult.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; vertical-align: top;width:17%;'>" & AddRoom.ToString & "</td>")
                            Else
                                strResult.AppendLine("<td class='TableData' style='width:17%;'></td>")
                            End If
                            'Result
                            If Not IsDBNull(drPhy("Result")) Then
                                strResult.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify;width:20%; white-space:pre-wrap;vertical-align: top;'>" & HttpUtility.HtmlEncode(drPhy("Result").ToString()) & "</td>")
                            Else
                                strResult.AppendLine("<td class='TableData' style='width:20%;'></td>")
                            End If
                            'Advice
                            If Not IsDBNull(drPhy("Advice")) Then
                                strResult.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify;width:20%; white-space:pre-wrap;vertical-align: top;'>" & HttpUtility.HtmlEncode(drPhy("Advice").ToString()) & "</td>")
                            Else
                                strResult.AppendLine("<td class='TableData' style='width:20%;'></td>")
                            End If
                            'Physiotherapist
                            If Not IsDBNull(drPhy("DoctorName")) Then
                                Dim strPhyDocName As New System.Text.StringBuilder
                                Dim DocNamearray() As String
                                DocNamearray = drPhy("DoctorName").ToString().Split(New Char() {","c})
                                If DocNamearray.Length > 0 Then
                                    For k As Integer = 0 To DocNamearray.Count - 1
                                        strPhyDocName.AppendLine(HttpUtility.HtmlEncode(DocNamearray(k).ToString()))
                                        strPhyDocName.AppendLine("<br />")

                                    Next
                                End If
                                strResult.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; vertical-align: top;width:20%;'>" & strPhyDocName.ToString() & "</td>")
                            Else
                                strResult.AppendLine("<td class='TableData' style='width:20%;'></td>")
                            End If

                            strResult.AppendLine("</tr>")
                            i += 1
                        Next

                        strResult.AppendLine("</tr>")
                        strResult.AppendLine("</table>")
                        strResult.AppendLine("</div>")
                    End If
                Next
                ' [Details] receives every note's heading and table, concatenated in the order
                ' GetPreviousResults returned the rows.
                strPreviewContent = strPreviewContent.Replace("[Details]", strResult.ToString)
            Else
                ' With no notes in the range, [Details] and every range header placeholder are
                ' blanked together.
                For Each token As String In {"[Details]", "[capStartDate]", "[StartDate]", "[capDuration]", "[Duration]", "[CAPREQDATE]", "[REQDATE]", "[CAPREQDOCTOR]", "[REQDOCTOR]"}
                    strPreviewContent = strPreviewContent.Replace(token, String.Empty)
                Next
            End If
            strResult.Clear()
            ' These placeholders belong to the single-result layout, so they are removed here.
            strPreviewContent = strPreviewContent.Replace("[capResultDate]", String.Empty)
            strPreviewContent = strPreviewContent.Replace("[ResultDate]", String.Empty)
            strPreviewContent = strPreviewContent.Replace("[CapSession]", String.Empty)
            strPreviewContent = strPreviewContent.Replace("[Session]", String.Empty)

            strPreviewContent = strPreviewContent.Replace("[REFDOCTOR]", String.Empty)
            strResult.Clear()
            ' Remarks are collected separately for [DiagRemark], unlike the single-result layout,
            ' which puts each remark beside its diagnosis.
            Dim strDiagRem As New System.Text.StringBuilder

            Dim dtdiagnosis As DataTable = phBLL.GetPhysioTherapyDiagnosis(Request("PhysioCode"))
            If dtdiagnosis IsNot Nothing AndAlso dtdiagnosis.Rows.Count > 0 Then
                Dim count As Integer = 0
                For Each dr As DataRow In dtdiagnosis.Rows
                    If count = 0 Then

                        ' Diagnosis text is built as plain lines with no table. The first row is
                        ' prefixed ": " and later rows are bare. count still goes up when
                        ' DIAG_DESC is null, so a null first row means no line gets the colon.
                        If Not IsDBNull(dr("DIAG_DESC")) Then
                            strResult.AppendLine(": " & HttpUtility.HtmlEncode(dr("DIAG_DESC").ToString))
                        End If
                    Else
                        If Not IsDBNull(dr("DIAG_DESC")) Then
                            strResult.AppendLine(HttpUtility.HtmlEncode(dr("DIAG_DESC").ToString))
                        End If
                    End If

                    ' The "<br/>" separator is added before every remark except the first. For
                    ' example, remarks R1 and R2 give "R1", then "<br/>", then "R2", each on its
                    ' own line.
                    If Not IsDBNull(dr("PDC_REMARKS")) Then
                        If Not strDiagRem.ToString() = String.Empty Then
                            strDiagRem.AppendLine("<br/>")
                        End If
                        strDiagRem.AppendLine(HttpUtility.HtmlEncode(dr("PDC_REMARKS").ToString))

                    End If

                    count = count + 1
                Next


                strPreviewContent = strPreviewContent.Replace("[Diagnosis]", strResult.ToString())

                ' If no row had a remark, the buffer is still empty and the placeholder is
                ' blanked.
                If Not strDiagRem.ToString() = String.Empty Then

                    strPreviewContent = strPreviewContent.Replace("[DiagRemark]", strDiagRem.ToString())

                Else
                    strPreviewContent = strPreviewContent.Replace("[DiagRemark]", String.Empty)

                End If
            Else
                strPreviewContent = strPreviewContent.Replace("[Diagnosis]", String.Empty)
                strPreviewContent = strPreviewContent.Replace("[DiagRemark]", String.Empty)
            End If
            strResult.Clear()
            ' Same treatment handling as the single-result preview: the first row's TREATMENT with
            ' a colon prefix.
            Dim dtdocNote As DataTable = phBLL.Physiotherapy(Request("PhysioCode"))
            If dtdocNote IsNot Nothing AndAlso dtdocNote.Rows.Count > 0 Then
                strResult.AppendLine(String.Concat(":", HttpUtility.HtmlEncode(dtdocNote.Rows(0).Item("TREATMENT").ToString)))
                strPreviewContent = strPreviewContent.Replace("[Treatment]", strResult.ToString)
            Else
                strPreviewContent = strPreviewContent.Replace("[Treatment]", String.Empty)
            End If

            ' As in the other method, the preview is assigned only after every replacement has
            ' succeeded.
            PrintAreaDiv.InnerHtml = strPreviewContent

        Catch ex As Exception
            ' The exception is logged with the method name, message and raw URL, then swallowed,
            ' so the page renders without the preview.
            Dim logFun As New GenFunction
            logFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

End Class
