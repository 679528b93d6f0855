Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.Odbc
Imports System.ComponentModel
Imports System.Web

Imports Cylaza.Mediware.PDFLibrary
Imports Cylaza.Mediware.PdfGenerator

Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.IO
Imports System.Text
Imports System.Math
Imports System.Globalization
Imports System.Runtime.InteropServices

Imports System.Globalization.CultureInfo

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the printable antenatal summary by filling an HTML template read from disk. It picks
    ''' the patient's antenatal visits according to the CallFrom request value and appends one block
    ''' per visit to a StringBuilder, which then replaces the [Details] placeholder. For each visit
    ''' it runs further queries for diagnosis, previous pregnancies, antenatal course, the visit's
    ''' note fields, obstetric remarks and gynaecology data, and it emits each section only when its
    ''' data is present. Infertility records are then fetched on similar CallFrom rules, rendered
    ''' into strInfert and placed into [Infertility]. The finished text is assigned to PrintAreaDiv.
    ''' </summary>
    Private Sub LoadAntinatalSummaryPrint()
        ' One AntenatalBLL instance serves every antenatal query in the method. These are the
        ' visit list, previous pregnancies, courses, the per-visit note row and obstetric remarks,
        ' so the same object is reused on every pass of the visit loop.
        Dim ANTBLL As New AntenatalBLL
        ' dtOPDetails is assigned only in the infertility part that runs after the visit loop. It
        ' holds one row per infertility record, and each row becomes its own block in strInfert.
        Dim dtOPDetails As DataTable
        ' Gen supplies the shared helpers used throughout the method: filling hospital information
        ' into the template, parsing request dates in dd/MM/yyyy form, formatting stored dates the
        ' same way, and writing to the log file in the Catch block.
        Dim Gen As New GenFunction
        ' DtTable is a scratch table that is reassigned several times in each visit pass: first to
        ' previous pregnancies, then to antenatal courses, then to the visit's own note row. Any
        ' code that reads DtTable.Rows(0) as note data must run after the last of those
        ' assignments, or it reads the wrong result.
        Dim DtTable As New DataTable
        ' sb collects the whole [Details] markup. One outer table is opened before the visit loop
        ' and closed after it, and every section in between is appended as a row of that outer
        ' table.
        Dim sb As New StringBuilder
        ' dtSearch starts as an empty table rather than Nothing. If none of the CallFrom branches
        ' assigns it, the row-count test fails cleanly and [Details] is replaced with empty text
        ' instead of raising an error.
        Dim dtSearch As New DataTable
        ' stDetails holds the template text. It passes through several Replace calls, one per
        ' placeholder, and is finally assigned to PrintAreaDiv; Replace returns a new string, so
        ' each result must be assigned back.
        Dim stDetails As String = ""
        ' These two hold the parsed bounds for the RANGEWISE antenatal query only. The infertility
        ' query parses its own pair of dates later, from slightly different request keys.
        Dim dFromDate, dToDate As Date
        ' OpnKey carries the current visit's OPN_KEY through the loop body. It ties the
        ' previous-pregnancy query and the per-visit notes query to that visit.
        Dim OpnKey As Integer
        Dim objSr As StreamReader
        Dim strPrevPregnancy As String = ""
        Dim strANTINVESTIGATIONS As String = ""
        ' strGYN is rebuilt from scratch on each visit pass, because its first assignment in the
        ' gynaecology block replaces any earlier content. It is then appended to sb once per pass.
        Dim strGYN As String = ""
        ' strInfert gathers the markup for every infertility record. It replaces [Infertility]
        ' once, after all records have been rendered.
        Dim strInfert As String = ""

        sb.Append("")

        ' The Try covers everything up to the final InnerHtml assignment. A failure anywhere,
        ' whether in reading the file, a query or a column lookup, skips straight to logging, and
        ' PrintAreaDiv is not assigned by this method.
        Try

            ' The visible title is set before any data is read, so it shows even when no visits or
            ' infertility records are found or when a later step fails.
            spTitle.InnerText = "Antenatal Summary"

            ' Server.MapPath("~") resolves the application root on disk, and the template is
            ' expected in its html subfolder. If Antenatal.html is missing, OpenText throws, and
            ' the Catch block logs the error.
            Dim sBasePath As String = Server.MapPath("~") & "\html\"
            Dim fn As New System.IO.FileInfo(sBasePath & "Antenatal.html")
            objSr = fn.OpenText
            ' The whole template is HTML-decoded after reading, so entity-encoded markup in the
            ' file becomes literal markup. Placeholders such as [Heading], [Details] and
            ' [Infertility] must appear in the decoded text for the Replace calls below to find
            ' them.
            stDetails = Server.HtmlDecode(objSr.ReadToEnd)
            ' Closing the reader here releases the template file before any database work begins.
            objSr.Close()

            ' Gen.HospitalInformation and PatientDetails both receive the decoded template before
            ' this method replaces any of its own placeholders. Whatever they contribute comes
            ' ahead of the heading, details and infertility substitutions.
            Gen.HospitalInformation(stDetails, "")

            PatientDetails(stDetails)

            ' Only [Heading] gets fixed text. [Details] and [Infertility] are filled later from
            ' query results and are always replaced, with empty text when there is no data.
            stDetails = stDetails.Replace("[Heading]", "Antenatal Summary")

            ' The range query runs only when CallFrom is RANGEWISE and both Fromdate and ToDate
            ' are non-empty. A RANGEWISE request that is missing either date matches none of the
            ' three branches, so dtSearch stays empty and the details area prints blank. VB's And
            ' evaluates both sides, which is harmless here because each side is only a request
            ' read.
            If (Request("CallFrom") = "RANGEWISE" And Request("Fromdate") <> "") And Request("ToDate") <> "" Then
                ' Both request values are parsed day first, in dd/MM/yyyy form. A month-first
                ' string would be read with day and month swapped, or fail to parse.
                Gen.ConvertToDate(Request("Fromdate"), dFromDate, "dd/MM/yyyy")
                Gen.ConvertToDate(Request("ToDate"), dToDate, "dd/MM/yyyy")
                ' Passing key 0 together with the two bounds asks for the patient's notes inside
                ' the date range. This call differs from the SHOWALL call below only in the date
                ' arguments.
                dtSearch = ANTBLL.LoadAntenatalNotes(0, Request("PT_NO"), "", dFromDate, dToDate, "")
            ElseIf Request("CallFrom") = "SHOWALL" Then
                ' SHOWALL makes the same call as the range query but passes Nothing for both
                ' bounds, so only the patient number and key 0 remain as criteria.
                dtSearch = ANTBLL.LoadAntenatalNotes(0, Request("PT_NO"), "", Nothing, Nothing, "")
            ElseIf Request("CallFrom") = "VISITWISE" Then
                ' VISITWISE passes OPN_KEY from the request instead of 0, which narrows the result
                ' to that visit. The request text is converted implicitly to whatever type the
                ' parameter expects.
                dtSearch = ANTBLL.LoadAntenatalNotes(Request("OPN_KEY"), Request("PT_NO"), "", Nothing, Nothing, "")
            End If

            ' The whole details section depends on at least one visit row. With no rows, the Else
            ' branch replaces [Details] with empty text, and the infertility part still runs
            ' afterwards.
            If dtSearch IsNot Nothing AndAlso dtSearch.Rows.Count > 0 Then
                ' The outer table wraps every visit. Its repeat-header style is a print-layout
                ' hint, and each section below is emitted as one row of this table.
                sb.AppendLine("<table class='W100 LGShadow LGBorder' style='width:100%;repeat-header:yes'>")
                ' Each search row is one visit. Its sections appear in a fixed order: date,
                ' diagnosis, previous pregnancies, antenatal courses, notes, obstetric remarks
                ' with investigations, USG, diet, counseling, then gynaecology.
                For Each dr As DataRow In dtSearch.Rows
                    ' OPN_KEY is converted implicitly from the row's Object value to Integer. This
                    ' key drives the previous-pregnancy lookup and the per-visit notes lookup made
                    ' in this pass.
                    OpnKey = dr("OPN_KEY")
                    'load old notes.
                    DtTable = ANTBLL.LoadPrevPregnancyDetails(OpnKey, Request("PT_NO"), "SUMMARY", Nothing, Nothing)

                    sb.AppendLine("<tr>")
                    ' Each visit opens with a row showing its ANT_DATE formatted as dd/MM/yyyy,
                    ' which separates the blocks of consecutive visits on the printout.
                    sb.AppendLine("<td ><div class='SubText'>" + Gen.GetDateString(dr("ANT_DATE"), "dd/MM/yyyy") + "</div></td>")
                    sb.AppendLine("</tr>")

                    ' New DTO and BLL instances are created on every visit pass. The DTO created
                    ' here is immediately replaced by the result of GetOpConsultation.
                    Dim OpConsultDtoObj As New OpConsultDto
                    Dim OPBll As New OpConsultBLL

                    ' The consultation is looked up by the IP_NO, pt_no and Do_Code columns of the
                    ' current search row, not by request values, so each visit can show a
                    ' different diagnosis.
                    OpConsultDtoObj = OPBll.GetOpConsultation(dr("IP_NO"), dr("pt_no"), dr("Do_Code"), "N")
                    ' A positive OpnKey on the returned DTO is the test for a usable consultation.
                    ' The diagnosis box appears only when that holds and OtherDiagnosis is
                    ' non-blank after trimming.
                    If OpConsultDtoObj.OpnKey > 0 Then
                        If OpConsultDtoObj.OtherDiagnosis.Trim <> "" Then
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td>")
                            sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder  W98' style='box-sizing: border-box;'>")
                            sb.AppendLine("<h4>Diagnosis</h4>")
                            ' HtmlEncode makes the diagnosis text print as plain text rather than
                            ' being parsed as markup. The pre-wrap and break-word styles keep
                            ' typed line breaks and wrap long unbroken words inside the box.
                            sb.AppendLine("<div class='' style='margin-bottom: 0px;white-space:pre-wrap;word-break:break-word;padding:8px;'>" + HttpUtility.HtmlEncode(OpConsultDtoObj.OtherDiagnosis) + "")
                            sb.AppendLine("</div>")
                            sb.AppendLine("</div>")
                            sb.AppendLine("</td>")

                            sb.AppendLine("</tr>")
                        End If
                    End If

                    ' The previous-pregnancy table is emitted only when the lookup for this visit
                    ' returned at least one row. Without rows, no heading is printed either.
                    If DtTable IsNot Nothing AndAlso DtTable.Rows.Count > 0 Then
                        'PREVIOUS PREGNANCY
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>")
                        sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                        sb.AppendLine("<h4>Previous Pregnancies </h4>")
                        sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-top: 2px;'>")
                        ' The header defines ten columns. Each data row below must add ten cells
                        ' in the same order, or the columns drift under the wrong headings.
                        sb.AppendLine("<table class='TableData  TableDataHover' style='width:100%;' cellspacing='0' cellpadding='5'>")
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableHead'>Sl.No</td>")
                        sb.AppendLine("<td class='TableHead'> Year</td>")
                        sb.AppendLine("<td class='TableHead'> Gender</td>")
                        sb.AppendLine("<td class='TableHead'> Gest.age(weeks)</td>")
                        sb.AppendLine("<td class='TableHead'> Birth wt.(kg)</td>")
                        sb.AppendLine("<td class='TableHead'> Type of delivery</td>")
                        sb.AppendLine("<td class='TableHead'> Place of birth</td>")
                        sb.AppendLine("<td class='TableHead'> Duration</td>")
                        sb.AppendLine("<td class='TableHead'> Current status</td>")
                        sb.AppendLine("<td class='TableHead'> Comments</td>")
                        sb.AppendLine("</tr>")

                        ' ppindex numbers the rows from 1 and is incremented at the end of each
                        ' row, so three previous pregnancies print as 1, 2 and 3.
                        Dim ppindex As Integer = 1
                        For Each prdr As DataRow In DtTable.Rows
                            sb.AppendLine("<tr>")
                            ' The serial number is generated locally and does not come from any
                            ' stored column.
                            sb.AppendLine("<td class='TableData'>" & ppindex & "</td>")
                            sb.AppendLine("<td class='TableData'>" & prdr("PP_YEAR") & "</td>")
                            ' Gender maps F to Female and M to Male, and a DBNull value gives an
                            ' empty cell. The two comparisons run only after the DBNull check,
                            ' because comparing DBNull with a string would throw.
                            If Not IsDBNull(prdr("PP_GENDER")) Then
                                If prdr("PP_GENDER") = "F" Then
                                    sb.AppendLine("<td class='TableData'>" & "Female" & "</td>")
                                ElseIf prdr("PP_GENDER") = "M" Then
                                    sb.AppendLine("<td class='TableData'>" & "Male" & "</td>")
                                End If
                            Else
                                sb.AppendLine("<td class='TableData'>" & "" & "</td>")
                            End If
                            ' These columns are concatenated with &, which treats DBNull as empty
                            ' text, so missing values print as blank cells without explicit
                            ' checks.
                            sb.AppendLine("<td class='TableData'>" & prdr("PP_GESTAGE") & "</td>")
                            sb.AppendLine("<td class='TableData'>" & prdr("PP_BIRTHWT") & "</td>")
                            sb.AppendLine("<td class='TableData'>" & prdr("PP_DELTYPE") & "</td>")
                            sb.AppendLine("<td class='TableData'>" & prdr("PP_BIRTHPLACE") & "</td>")
                            sb.AppendLine("<td class='TableData'>" & prdr("PP_DURATION") & "</td>")
                            sb.AppendLine("<td class='TableData'>" & prdr("PPC_CURRSTATUS") & "</td>")
                            ' Appending an empty string turns a DBNull comment into text before
                            ' HtmlEncode. The encoded comment then wraps inside its cell under the
                            ' pre-wrap and break-all styles.
                            sb.AppendLine("<td class='TableData' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>" & HttpUtility.HtmlEncode(prdr("PP_COMMENTS") & "") & "</td>")
                            sb.AppendLine("</tr>")
                            ppindex += 1
                        Next
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")
                        sb.AppendLine("</div>")
                        sb.AppendLine("</td>")
                        sb.AppendLine("</tr>")
                    End If

                    ' Clear empties the previous-pregnancy result before DtTable is pointed at the
                    ' course result. The Clear itself does not affect what the course query
                    ' returns.
                    DtTable.Clear()
                    ' The course query uses key 0 and the patient number rather than OpnKey. Its
                    ' result therefore depends only on the patient, and the same course table is
                    ' rendered under every visit in the loop.
                    DtTable = ANTBLL.LoadAntenatalCourse(0, Request("PT_NO"), "Y", 0)
                    If DtTable IsNot Nothing AndAlso DtTable.Rows.Count > 0 Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>")
                        sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                        sb.AppendLine("<h4>Antenatal Courses </h4>")
                        sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-top: 2px;'>")
                        ' The header has eighteen cells. Header and data cells carrying
                        ' clsNewFormat sit at matching positions, so when a column is added or
                        ' removed both rows must be changed together to keep them paired.
                        sb.AppendLine("<table class='clsantentaldata TableData  TableDataHover' style='width:100%;' cellspacing='0' cellpadding='5'>")
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableHead'>Sl.No</td>")
                        sb.AppendLine("<td class='TableHead'>Date</td>")
                        sb.AppendLine("<td class='TableHead'> Weight(Kg)</td>")
                        sb.AppendLine("<td class='TableHead'> BP</td>")
                        sb.AppendLine("<td class='TableHead'> Complaint</td>")
                        sb.AppendLine("<td class='TableHead'> Gest.age(U)</td>")
                        sb.AppendLine("<td class='TableHead clsNewFormat'> Gest.age(D)</td>")
                        sb.AppendLine("<td class='TableHead'> Fundal Ht(cm)</td>")
                        sb.AppendLine("<td class='TableHead clsNewFormat'> Urine Sug/Pro</td>")
                        sb.AppendLine("<td class='TableHead clsNewFormat'> Hb(gm%)</td>")
                        sb.AppendLine("<td class='TableHead'> Presentation</td>")
                        sb.AppendLine("<td class='TableHead'> FHS</td>")
                        sb.AppendLine("<td class='TableHead clsNewFormat'> Liquor status</td>")
                        sb.AppendLine("<td class='TableHead'> Odema.ft</td>")
                        sb.AppendLine("<td class='TableHead clsNewFormat'> Return visit</td>")
                        sb.AppendLine("<td class='TableHead clsNewFormat'> Signature</td>")
                        sb.AppendLine("<td class='TableHead clsNewFormat'> High Risk</td>")
                        sb.AppendLine("<td class='TableHead'> Comments</td>")
                        sb.AppendLine("</tr>")
                        ' ipindex starts at 0 and is incremented before it is printed, which gives
                        ' the same 1-based numbering as the previous-pregnancy table.
                        Dim ipindex As Integer = 0
                        For Each dr1 As DataRow In DtTable.Rows
                            ipindex = ipindex + 1
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData'>" & ipindex & "</td>")
                            ' AC_DATE goes through VB's ordinary string conversion. Its text
                            ' therefore follows the server's current culture, unlike the
                            ' dd/MM/yyyy dates produced by Gen.GetDateString elsewhere.
                            sb.AppendLine("<td class='TableData'>" & dr1("AC_DATE") & "</td>")
                            ' Val reads the leading number from the text, so "0", "0.00" or an
                            ' empty value gives 0 and prints a blank cell, while "62.5" prints as
                            ' stored. IIf evaluates both branches, which is harmless here because
                            ' both are plain values.
                            sb.AppendLine("<td class='TableData'>" & IIf(Val(dr1("AC_WEIGHT").ToString) = 0.0, "", dr1("AC_WEIGHT")) & "</td>")
                            sb.AppendLine("<td class='TableData'>" & dr1("AC_BP") & "</td>")
                            ' ToString turns a DBNull complaint into empty text. The wrapping
                            ' styles let long complaint text break inside the narrow cell.
                            sb.AppendLine("<td class='TableData' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>" & dr1("ACC_COMPLAINTS").ToString & "</td>")
                            sb.AppendLine("<td class='TableData' style='text-align:center;'>" & dr1("AC_GESTAGEU") & "</td>")
                            sb.AppendLine("<td class='TableData clsNewFormat' style='text-align:center;'>" & dr1("AC_GESTAGE") & "</td>")
                            sb.AppendLine("<td class='TableData'>" & dr1("AC_FUNDALHT") & "</td>")
                            sb.AppendLine("<td class='TableData clsNewFormat'>" & dr1("AC_URINESUG") & "</td>")
                            sb.AppendLine("<td class='TableData clsNewFormat'>" & dr1("AC_HB") & "</td>")
                            sb.AppendLine("<td class='TableData'>" & dr1("AC_PRESENTN") & "</td>")
                            sb.AppendLine("<td class='TableData'>" & dr1("AC_FH") & "</td>")
                            sb.AppendLine("<td class='TableData clsNewFormat'>" & dr1("ACC_LIQUORSTATE") & "</td>")
                            sb.AppendLine("<td class='TableData'>" & dr1("AC_ODEMAFT") & "</td>")
                            sb.AppendLine("<td class='TableData clsNewFormat'>" & dr1("AND_RETVISIT") & "</td>")
                            sb.AppendLine("<td class='TableData clsNewFormat' style='text-align:center;'>" & dr1("AC_SIGN") & "</td>")
                            sb.AppendLine("<td class='TableData clsNewFormat'>" & dr1("AC_HRISK") & "</td>")
                            ' The course comment is the only free-text course field passed through
                            ' HtmlEncode. The & "" in front of the encode turns DBNull into empty
                            ' text first.
                            sb.AppendLine("<td class='TableData' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>" & HttpUtility.HtmlEncode(dr1("AC_COMM") & "") & "</td>")
                            sb.AppendLine("</tr>")
                        Next
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")
                        sb.AppendLine("</div>")
                        sb.AppendLine("</td>")
                        sb.AppendLine("</tr>")
                    End If
                    ' The course rows are cleared before DtTable is reassigned to the notes query
                    ' for this visit.
                    DtTable.Clear()

                    ' The notes are reloaded for this visit's OpnKey with an empty patient number
                    ' and the request's DoCode. Only the first returned row is read below.
                    DtTable = ANTBLL.LoadAntenatalNotes(OpnKey, "", Request("DoCode"), Nothing, Nothing, "")
                    If DtTable IsNot Nothing AndAlso DtTable.Rows.Count > 0 Then
                        ' The With block targets the first note row. The code inside still writes
                        ' DtTable.Rows(0) in full, so every field read in this block comes from
                        ' that single row.
                        With DtTable.Rows(0)
                            ' A non-null LMP gates the whole notes table: history, physical and
                            ' pelvic examination, ultrasound, delivery assessment and discussion
                            ' topics. The obstetric remarks and the blocks after them lie outside
                            ' this gate and print whenever a note row exists.
                            If Not IsDBNull(DtTable.Rows(0)("LMP")) Then
                                'SUMMARY
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td>")
                                sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                                sb.AppendLine("<h4>Antenatal Notes</h4>")
                                sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-top: 2px;'>")
                                ' The notes table uses a four-column layout of label, value,
                                ' label, value. Single-value rows give the value colspan 3, so
                                ' every row fills the full width.
                                sb.AppendLine("<table class='clsantentaldata TableData  TableDataHover' style='width:100%;'>")
                                sb.AppendLine("<tr>")
                                ' Section headings span all four columns and use the same inline
                                ' style. History, Physical Exam, Pelvic Examination, Ultra Sound,
                                ' the delivery assessment and Discussion Topics all follow this
                                ' pattern.
                                sb.AppendLine("<td colspan='4' style='color: #2196f3; font-size: larger;font-weight: bold;'>History</td>")
                                sb.AppendLine("</tr>")
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td style='width:18%;'>LMP</td>")
                                ' LMP is known to be non-null here because of the gate above, so
                                ' it is formatted without a further check.
                                sb.AppendLine("<td  style='width:14%;'>: " + Gen.GetDateString(DtTable.Rows(0)("LMP"), "dd/MM/yyyy") + "</td>")
                                sb.AppendLine("<td  style='width:16%;'>EDD by date</td>")
                                ' The If operator evaluates only the branch it chooses, so
                                ' GetDateString is never called with DBNull. A missing EDD prints
                                ' just the colon.
                                sb.AppendLine("<td>: " + If(Not IsDBNull(DtTable.Rows(0)("EDD")), Gen.GetDateString(DtTable.Rows(0)("EDD"), "dd/MM/yyyy"), "") + "</td>")
                                sb.AppendLine("</tr>")
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td>US EDD</td>")
                                sb.AppendLine("<td>: " + If(Not IsDBNull(DtTable.Rows(0)("US")), Gen.GetDateString(DtTable.Rows(0)("US"), "dd/MM/yyyy"), "") + "</td>")
                                sb.AppendLine("<td>Revised EDD</td>")
                                sb.AppendLine("<td>: " + If(Not IsDBNull(DtTable.Rows(0)("EDD_REVISED")), Gen.GetDateString(DtTable.Rows(0)("EDD_REVISED"), "dd/MM/yyyy"), "") + "</td>")
                                sb.AppendLine("</tr>")
                                sb.AppendLine("<tr class='clsNewFormat'>")
                                sb.AppendLine("<td>Menarche Year</td>")
                                ' Menarche and marital years are printed without a null check.
                                ' DBNull concatenates as empty text, so a missing value leaves ":
                                ' " on its own.
                                sb.AppendLine("<td>: " & DtTable.Rows(0)("ANN_MENARCH") & "</td>")
                                sb.AppendLine("<td>Marital Year</td>")
                                sb.AppendLine("<td>: " & DtTable.Rows(0)("ANN_MARITAL") & "</td>")
                                sb.AppendLine("</tr>")
                                ' The previous-cycles row is printed only when LMP_CYCLE has a
                                ' value. It is the only history row that spans three value columns
                                ' this early in the table.
                                If Not IsDBNull(DtTable.Rows(0)("LMP_CYCLE")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>Previous cycles</td>")
                                    sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("LMP_CYCLE") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                ' The row is opened before either check. If both Gravida and Para
                                ' are null an empty row remains, and if only one is present the
                                ' row holds two cells instead of four.
                                sb.AppendLine("<tr>")
                                If Not IsDBNull(DtTable.Rows(0)("GRAVIDA")) Then
                                    sb.AppendLine("<td>Gravida</td>")
                                    sb.AppendLine("<td>: " & DtTable.Rows(0)("GRAVIDA") & "</td>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("para")) Then
                                    sb.AppendLine("<td>Para</td>")
                                    sb.AppendLine("<td>: " & DtTable.Rows(0)("para") & "</td>")
                                End If
                                sb.AppendLine("</tr>")
                                sb.AppendLine("<tr>")
                                ' Live births and abortions follow the same pair-in-one-row
                                ' pattern as Gravida and Para, each pair of cells depending on its
                                ' own null check.
                                If Not IsDBNull(DtTable.Rows(0)("TOT_LIVE_BIRTH")) Then
                                    sb.AppendLine("<td>Total live births</td>")
                                    sb.AppendLine("<td>: " & DtTable.Rows(0)("TOT_LIVE_BIRTH") & "</td>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("TOT_ABORTION")) Then
                                    sb.AppendLine("<td>Total abortions</td>")
                                    sb.AppendLine("<td>: " & DtTable.Rows(0)("TOT_ABORTION") & " </td>")
                                End If
                                sb.AppendLine("</tr>")
                                sb.AppendLine("<tr>")
                                If Not IsDBNull(DtTable.Rows(0)("TOT_ECTOPIC")) Then
                                    sb.AppendLine("<td>Total ectopic</td>")
                                    sb.AppendLine("<td>: " & DtTable.Rows(0)("TOT_ECTOPIC") & "</td>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("TOT_STILLBIRTH")) Then
                                    sb.AppendLine("<td>Total stillbirths</td>")
                                    sb.AppendLine("<td>: " & DtTable.Rows(0)("TOT_STILLBIRTH") & " </td>")
                                End If
                                sb.AppendLine("</tr>")
                                sb.AppendLine("<tr>")
                                ' Neonatal deaths are hidden both when null and when zero. The
                                ' inner comparison is late-bound, so a stored 0 is suppressed and
                                ' a stored 2 prints as ": 2".
                                If Not IsDBNull(DtTable.Rows(0)("TOT_NEONATAL_DEATH")) Then
                                    If DtTable.Rows(0)("TOT_NEONATAL_DEATH") <> 0 Then
                                        sb.AppendLine("<td>Total neonatal deaths</td>")
                                        sb.AppendLine("<td>: " & DtTable.Rows(0)("TOT_NEONATAL_DEATH") & "</td>")
                                    End If
                                End If
                                ' The heaviest birth weight is hidden when null or zero, and "kg"
                                ' is appended with no space, so a stored 3.2 prints as ": 3.2kg".
                                If Not IsDBNull(DtTable.Rows(0)("HEAVY_BIRTH_WEIGHT")) Then
                                    If DtTable.Rows(0)("HEAVY_BIRTH_WEIGHT") <> 0 Then
                                        sb.AppendLine("<td>Heaviest birth weight</td>")
                                        sb.AppendLine("<td>: " & DtTable.Rows(0)("HEAVY_BIRTH_WEIGHT") & "kg</td>")
                                    End If
                                End If
                                sb.AppendLine("</tr>")
                                sb.AppendLine("<tr>")

                                ' Total pregnancies and lowest birth weight share a row and follow
                                ' the same rule: a null or zero value hides its pair of cells.
                                If Not IsDBNull(DtTable.Rows(0)("TOT_PREGNANCY")) Then
                                    If DtTable.Rows(0)("TOT_PREGNANCY") <> 0 Then
                                        sb.AppendLine("<td>Total pregnancies</td>")
                                        sb.AppendLine("<td>: " & DtTable.Rows(0)("TOT_PREGNANCY") & "</td>")
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("LOW_BIRTH_WEIGHT")) Then
                                    If DtTable.Rows(0)("LOW_BIRTH_WEIGHT") <> 0 Then
                                        sb.AppendLine("<td>Lowest birth weight</td>")
                                        sb.AppendLine("<td>: " & DtTable.Rows(0)("LOW_BIRTH_WEIGHT") & "kg</td>")
                                    End If
                                End If
                                sb.AppendLine("</tr>")

                                ' Each history text field gets its own full-width row, and only
                                ' when non-null. The value is printed as stored.
                                If Not IsDBNull(DtTable.Rows(0)("ANC_MEDICALHIST")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>Medical History</td>")
                                    sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("ANC_MEDICALHIST") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_AANEMIA")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>Anaemia</td>")
                                    sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("ANC_AANEMIA") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_UTI")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>UTI</td>")
                                    sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("ANC_UTI") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_TORCHINFEC")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>TORCH Infections</td>")
                                    sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("ANC_TORCHINFEC") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_OTHERS")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>Others</td>")
                                    sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("ANC_OTHERS") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("MICTURITION")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>Micturition</td>")
                                    sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("MICTURITION") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("bowels")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>Bowels</td>")
                                    sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("bowels") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("FLOW")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>Flow</td>")
                                    sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("FLOW") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DYMENO")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>Dysmenorrhoea</td>")
                                    sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("DYMENO") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                ' IMB, PCB and PMB are shown as Yes only for the exact value "Y".
                                ' Any other non-null value, such as "N", prints No, and a null
                                ' value hides the row.
                                If Not IsDBNull(DtTable.Rows(0)("IMB")) Then
                                    sb.AppendLine("<tr class='clsNewFormat'>")
                                    sb.AppendLine("<td>Inter Menstrual Bleeding</td>")
                                    If DtTable.Rows(0)("IMB") = "Y" Then
                                        sb.AppendLine("<td colspan='3'>: Yes</td>")
                                    Else
                                        sb.AppendLine("<td colspan='3'>: No</td>")
                                    End If
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("PCB")) Then
                                    sb.AppendLine("<tr class='clsNewFormat'>")
                                    sb.AppendLine("<td>Post Coital Bleeding</td>")
                                    If DtTable.Rows(0)("PCB") = "Y" Then
                                        sb.AppendLine("<td colspan='3'>: Yes</td>")
                                    Else
                                        sb.AppendLine("<td colspan='3'>: No</td>")
                                    End If
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("PMB")) Then
                                    sb.AppendLine("<tr class='clsNewFormat'>")
                                    sb.AppendLine("<td>Post Menopausal Bleeding</td>")
                                    If DtTable.Rows(0)("PMB") = "Y" Then
                                        sb.AppendLine("<td colspan='3'>: Yes</td>")
                                    Else
                                        sb.AppendLine("<td colspan='3'>: No</td>")
                                    End If
                                    sb.AppendLine("</tr>")
                                End If
                                ' IsPhysical is declared here but serves as a "section has
                                ' content" flag for the ultrasound, delivery assessment and
                                ' discussion blocks. It is reset to False before each of them.
                                Dim IsPhysical As Boolean = False
                                sb.AppendLine("<tr>")
                                ' The Physical Exam heading is printed unconditionally, even when
                                ' no examination flag below is "Y", in which case it appears with
                                ' no rows under it.
                                sb.AppendLine("<td colspan='4' style='color: #2196f3; font-size: larger;font-weight: bold;'>Physical Exam</td>")
                                sb.AppendLine("</tr>")
                                'PHYSICAL EXAMINATION
                                If Not IsDBNull(DtTable.Rows(0)("AND_PHYEXAMDATE")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>Physical Examination Date</td>")
                                    ' The examination date goes in through ordinary string
                                    ' conversion, so its format follows the server culture rather
                                    ' than dd/MM/yyyy.
                                    sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("AND_PHYEXAMDATE") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                ' Each examination item appears only when its flag is exactly "Y".
                                ' The row then shows the matching _REM remark, HTML-encoded, and a
                                ' flagged item with no remark prints just the colon.
                                If Not IsDBNull(DtTable.Rows(0)("PE_HEAD")) Then
                                    If DtTable.Rows(0)("PE_HEAD") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Head/Neck/Thyroid</td>")
                                        sb.AppendLine("<td colspan='3'>:" & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_HEAD_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("PE_ENT")) Then
                                    If DtTable.Rows(0)("PE_ENT") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>ENT</td>")
                                        sb.AppendLine("<td colspan='3'> :" & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_ENT_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("PE_TEETH")) Then
                                    If DtTable.Rows(0)("PE_TEETH") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Teeth</td>")
                                        sb.AppendLine("<td colspan='3'>:" & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_TEETH_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("PE_BREAST")) Then
                                    If DtTable.Rows(0)("PE_BREAST") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Breast/Nipple</td>")
                                        sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_BREAST_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("PE_RESP")) Then
                                    If DtTable.Rows(0)("PE_RESP") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Respiratory System</td>")
                                        sb.AppendLine("<td colspan='3'>:" & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_RESP_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("PE_ABDOMEN")) Then
                                    If DtTable.Rows(0)("PE_ABDOMEN") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Abdomen</td>")
                                        sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_ABDOMEN_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("PE_CYTOLOGY")) Then
                                    If DtTable.Rows(0)("PE_CYTOLOGY") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>CVS</td>")
                                        sb.AppendLine("<td colspan='3'> :" & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_CYTOLOGY_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("PE_NEURO")) Then
                                    If DtTable.Rows(0)("PE_NEURO") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Neurology</td>")
                                        sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_NEURO_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("PE_HEART")) Then
                                    If DtTable.Rows(0)("PE_HEART") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Heart/Vascular</td>")
                                        sb.AppendLine("<td colspan='3'> :" & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_HEART_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If
                                ' The pelvic heading is printed unconditionally, like the Physical
                                ' Exam heading, and carries the clsNewFormat class on its row.
                                sb.AppendLine("<tr class='clsNewFormat'>")
                                sb.AppendLine("<td colspan='4' style='color: #2196f3; font-size: larger;font-weight: bold;'>Pelvic Examination</td>")
                                sb.AppendLine("</tr>")
                                'PELVIC EXAMINATION
                                If Not IsDBNull(DtTable.Rows(0)("PE_PELVIS")) Then
                                    If DtTable.Rows(0)("PE_PELVIS") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Vulva</td>")
                                        sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_PELVIS_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("PE_VAGINA")) Then
                                    If DtTable.Rows(0)("PE_VAGINA") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Vagina</td>")
                                        sb.AppendLine("<td colspan='3'> :" & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_VAGINA_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("PE_FORNICES")) Then
                                    If DtTable.Rows(0)("PE_FORNICES") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Fornices</td>")
                                        sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_FORNICES_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("PE_UTERUS")) Then
                                    If DtTable.Rows(0)("PE_UTERUS") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Uterus</td>")
                                        sb.AppendLine("<td colspan='3'> :" & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_UTERUS_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If

                                If Not IsDBNull(DtTable.Rows(0)("PE_CERVIX")) Then
                                    If DtTable.Rows(0)("PE_CERVIX") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Cervix</td>")
                                        sb.AppendLine("<td colspan='3'>:" & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_CERVIX_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("PE_ADNEXA")) Then
                                    If DtTable.Rows(0)("PE_ADNEXA") = "Y" Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Adnexa</td>")
                                        sb.AppendLine("<td colspan='3'>:" & HttpUtility.HtmlEncode(DtTable.Rows(0)("PE_ADNEXA_REM") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If

                                'ULTRASOUND
                                IsPhysical = False
                                ' The ultrasound heading is printed only if at least one of the
                                ' columns checked here is non-null. This list must name the same
                                ' columns as the output rows below, or the heading and its rows
                                ' fall out of step.
                                If Not IsDBNull(DtTable.Rows(0)("US_DATE")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_GESTAGE")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_AMNOFLUID")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_PRESENTATION")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_MATURITY")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_PLASANTA")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_BPD")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_FL")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_AC")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_EFW")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_CRL")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_PL")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_GS")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_YS")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_NT")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_HC")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_AFI")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_FH")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_DOPPLER")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_RATIO")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_ECTOPIC")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_COMMENTS")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("US_GENDER")) Then
                                    IsPhysical = True
                                End If
                                ' Once the flag is set, each ultrasound field still checks its own
                                ' null, so only the populated measurements are listed under the
                                ' heading.
                                If IsPhysical = True Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td colspan='4' style='color: #2196f3; font-size: larger;font-weight: bold;'>Ultra Sound</td>")
                                    sb.AppendLine("</tr>")

                                    If Not IsDBNull(DtTable.Rows(0)("US_DATE")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Ultra Sound Date</td>")
                                        ' The ultrasound date is concatenated through ordinary
                                        ' string conversion, so its format follows the server
                                        ' culture.
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_DATE") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If

                                    If Not IsDBNull(DtTable.Rows(0)("US_GESTAGE")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Gest age</td>")
                                        ' Gestational age joins three fields with spaces and adds
                                        ' " Days". Values 12, W and 3 print ": 12 W 3 Days", and a
                                        ' null middle field leaves a double space.
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_GESTAGE") & " " & DtTable.Rows(0)("US_AGEDURATION") & " " & DtTable.Rows(0)("US_GESTAGEDAYS") & " Days" & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If

                                    If Not IsDBNull(DtTable.Rows(0)("US_AMNOFLUID")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Amnotic fluid</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_AMNOFLUID") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_PRESENTATION")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Presentations</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_PRESENTATION") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("ANC_MATURITY")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Maturity</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("ANC_MATURITY") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_PLASANTA")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Placenta</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_PLASANTA") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_BPD")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>BPD</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_BPD") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_FL")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>FL</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_FL") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_AC")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>AC</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_AC") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_EFW")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>EFW</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_EFW") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_CRL")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>CRL</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_CRL") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_PL")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>PL</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_PL") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_GS")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>GS</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_GS") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_YS")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>YS</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_YS") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_NT")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>NT</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_NT") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_HC")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>HC</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_HC") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_AFI")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>AFI</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_AFI") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_FH")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>FH</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("US_FH") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("ANC_DOPPLER")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Doppler</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("ANC_DOPPLER") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("ANC_RATIO")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Ratio's</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("ANC_RATIO") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("ANC_ECTOPIC")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Ectopic</td>")
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("ANC_ECTOPIC") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_COMMENTS")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Comments</td>")
                                        ' Ultrasound comments are HTML-encoded and keep their
                                        ' typed line breaks. The & "" turns DBNull into text
                                        ' first, although the surrounding check already excludes
                                        ' it.
                                        sb.AppendLine("<td colspan='3' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("US_COMMENTS") & "") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("US_GENDER")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Gender Description</td>")
                                        ' The gender description is concatenated as stored, with
                                        ' the same wrapping styles used for the comments row.
                                        sb.AppendLine("<td colspan='3' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>: " & DtTable.Rows(0)("US_GENDER") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If

                                End If

                                'ASSESSMENT FOR DELIVERY
                                IsPhysical = False
                                ' The delivery-assessment block opens when any of its four columns
                                ' is non-null, and each of those columns is tested again before
                                ' its own row is written.
                                If Not IsDBNull(DtTable.Rows(0)("DA_ASSESS")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("AND_PELVICASESDATE")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DA_ANTENOTES")) Then
                                    IsPhysical = True
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DA_GENETIC")) Then
                                    IsPhysical = True
                                End If
                                If IsPhysical = True Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td colspan='4' style='color: #2196f3; font-size: larger;font-weight: bold;'>36 Weeks Delivery Assessment</td>")
                                    sb.AppendLine("</tr>")
                                    If Not IsDBNull(DtTable.Rows(0)("DA_ASSESS")) Then
                                        Dim sname As String = ""
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>36-37 weeks delivery assessment</td>")
                                        ' The assessment code maps S to Expect SVD, T to Trial of
                                        ' labour and E to Elective-CS. Any other non-null code,
                                        ' including an unexpected one, prints Repeat-CS.
                                        If DtTable.Rows(0)("DA_ASSESS") = "S" Then
                                            sname = "Expect SVD"
                                        ElseIf DtTable.Rows(0)("DA_ASSESS") = "T" Then
                                            sname = "Trial of labour"
                                        ElseIf DtTable.Rows(0)("DA_ASSESS") = "E" Then
                                            sname = "Elective-CS"
                                        Else
                                            sname = "Repeat-CS"
                                        End If
                                        sb.AppendLine("<td colspan='3'>: " & sname & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If

                                    If Not IsDBNull(DtTable.Rows(0)("AND_PELVICASESDATE")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Pelvic assesssment date</td>")
                                        ' The pelvic assessment date uses ordinary string
                                        ' conversion, so it follows the server culture like the
                                        ' other raw date columns.
                                        sb.AppendLine("<td colspan='3'>: " & DtTable.Rows(0)("AND_PELVICASESDATE") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DA_ANTENOTES")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Antenatal Notes</td>")
                                        ' The antenatal notes and genetic counselling text use
                                        ' pre-wrap, so multi-line entries keep their line breaks
                                        ' on the printout.
                                        sb.AppendLine("<td colspan='3' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>: " & DtTable.Rows(0)("DA_ANTENOTES") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If

                                    If Not IsDBNull(DtTable.Rows(0)("DA_GENETIC")) Then
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td>Genetic Counselling</td>")
                                        sb.AppendLine("<td colspan='3' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>: " & DtTable.Rows(0)("DA_GENETIC") & "</td>")
                                        sb.AppendLine("</tr>")
                                    End If

                                End If

                                'discussion topic
                                IsPhysical = False
                                ' The discussion block opens when any topic flag equals "Y".
                                ' Circumcision is the exception: it is tested by whether its
                                ' remark text is non-empty rather than by a Y flag.
                                If Not IsDBNull(DtTable.Rows(0)("DT_SMOKE")) Then
                                    If DtTable.Rows(0)("DT_SMOKE") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_ALCOHOL")) Then
                                    If DtTable.Rows(0)("DT_ALCOHOL") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_DRUG")) Then
                                    If DtTable.Rows(0)("DT_DRUG") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_WORKPLAN")) Then
                                    If DtTable.Rows(0)("DT_WORKPLAN") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_EXERCISE")) Then
                                    If DtTable.Rows(0)("DT_EXERCISE") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_COITUS")) Then
                                    If DtTable.Rows(0)("DT_COITUS") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_REST")) Then
                                    If DtTable.Rows(0)("DT_REST") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_TRAVEL")) Then
                                    If DtTable.Rows(0)("DT_TRAVEL") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_PREMATURE")) Then
                                    If DtTable.Rows(0)("DT_PREMATURE") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_PREGNANCY")) Then
                                    If DtTable.Rows(0)("DT_PREGNANCY") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_PRENATAL")) Then
                                    If DtTable.Rows(0)("DT_PRENATAL") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_DENTAL")) Then
                                    If DtTable.Rows(0)("DT_DENTAL") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_RSKJVD")) Then
                                    If DtTable.Rows(0)("ANC_RSKJVD") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_BREASTFEED")) Then
                                    If DtTable.Rows(0)("DT_BREASTFEED") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_NUTRITION")) Then
                                    If DtTable.Rows(0)("DT_NUTRITION") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_DIET")) Then
                                    If DtTable.Rows(0)("DT_DIET") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_BREASTCARE")) Then
                                    If DtTable.Rows(0)("DT_BREASTCARE") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_FMCOUNTS")) Then
                                    If DtTable.Rows(0)("DT_FMCOUNTS") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_PAINRELIEF")) Then
                                    If DtTable.Rows(0)("DT_PAINRELIEF") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_DELIVERYTYPE")) Then
                                    If DtTable.Rows(0)("DT_DELIVERYTYPE") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_LABOURSUPP")) Then
                                    If DtTable.Rows(0)("DT_LABOURSUPP") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_EARLYDISCHARGE")) Then
                                    If DtTable.Rows(0)("DT_EARLYDISCHARGE") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_CIRCUMREM")) Then
                                    ' For circumcision, the non-null value is converted to text,
                                    ' and only a non-empty string sets the flag.
                                    If DtTable.Rows(0)("DT_CIRCUMREM").ToString() <> "" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("DT_ROOM")) Then
                                    If DtTable.Rows(0)("DT_ROOM") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_DTOTHER")) Then
                                    If DtTable.Rows(0)("ANC_DTOTHER") = "Y" Then
                                        IsPhysical = True
                                    End If
                                End If
                                ' Each topic row checks again for its own flag, so only the
                                ' flagged topics appear under the heading.
                                If IsPhysical = True Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td colspan='4' style='color: #2196f3; font-size: larger;font-weight: bold;'>Discussion Topics</td>")
                                    sb.AppendLine("</tr>")
                                    If Not IsDBNull(DtTable.Rows(0)("DT_SMOKE")) Then
                                        If DtTable.Rows(0)("DT_SMOKE") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Smoking</td>")
                                            ' Every topic follows the same shape: flag column X
                                            ' shows the remark column XREM, HTML-encoded with
                                            ' DBNull turned into empty text.
                                            sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_SMOKEREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_ALCOHOL")) Then
                                        If DtTable.Rows(0)("DT_ALCOHOL") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Alcohol</td>")
                                            sb.AppendLine("<td colspan='3'>:" & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_ALCOHOLREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_DRUG")) Then
                                        If DtTable.Rows(0)("DT_DRUG") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Drug use</td>")
                                            sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_DRUGREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_WORKPLAN")) Then
                                        If DtTable.Rows(0)("DT_WORKPLAN") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Work plan</td>")
                                            sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_WORKPLANREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_EXERCISE")) Then
                                        If DtTable.Rows(0)("DT_EXERCISE") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Exercise</td>")
                                            sb.AppendLine("<td colspan='3'> :" & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_EXERCISEREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_COITUS")) Then
                                        If DtTable.Rows(0)("DT_COITUS") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Coitus</td>")
                                            sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_COITUSREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_REST")) Then
                                        If DtTable.Rows(0)("DT_REST") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Rest</td>")
                                            sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_RESTREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_TRAVEL")) Then
                                        If DtTable.Rows(0)("DT_TRAVEL") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Travel</td>")
                                            sb.AppendLine("<td colspan='3'> :" & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_TRAVELREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_PREMATURE")) Then
                                        If DtTable.Rows(0)("DT_PREMATURE") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Premature labour</td>")
                                            sb.AppendLine("<td colspan='3'> :" & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_PREMATUREREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_PREGNANCY")) Then
                                        If DtTable.Rows(0)("DT_PREGNANCY") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Pregnancy Complications</td>")
                                            sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_PREGNANCYREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_PRENATAL")) Then
                                        If DtTable.Rows(0)("DT_PRENATAL") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Prenatal classes</td>")
                                            sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_PRENATALREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_DENTAL")) Then
                                        If DtTable.Rows(0)("DT_DENTAL") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Dental care</td>")
                                            sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_DENTALREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("ANC_RSKJVD")) Then
                                        If DtTable.Rows(0)("ANC_RSKJVD") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Risk of IVD</td>")
                                            sb.AppendLine("<td colspan='3'> :" & HttpUtility.HtmlEncode(DtTable.Rows(0)("ANC_RSKJVDREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_BREASTFEED")) Then
                                        If DtTable.Rows(0)("DT_BREASTFEED") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Breast feeding</td>")
                                            sb.AppendLine("<td colspan='3'>:" & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_BREASTFEEDREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_NUTRITION")) Then
                                        If DtTable.Rows(0)("DT_NUTRITION") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Nutrition</td>")
                                            sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_NUTRITIONREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_DIET")) Then
                                        If DtTable.Rows(0)("DT_DIET") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Diet</td>")
                                            sb.AppendLine("<td colspan='3'> :" & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_DIETREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_BREASTCARE")) Then
                                        If DtTable.Rows(0)("DT_BREASTCARE") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Breast care</td>")
                                            sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_BREASTCAREREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_FMCOUNTS")) Then
                                        If DtTable.Rows(0)("DT_FMCOUNTS") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>FM Counts</td>")
                                            sb.AppendLine("<td colspan='3'> :" & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_FMCOUNTSREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_PAINRELIEF")) Then
                                        If DtTable.Rows(0)("DT_PAINRELIEF") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Pain relief</td>")
                                            sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_PAINRELIEFREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_DELIVERYTYPE")) Then
                                        If DtTable.Rows(0)("DT_DELIVERYTYPE") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Delivery type</td>")
                                            sb.AppendLine("<td colspan='3'> :" & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_DELIVERYTYPEREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_LABOURSUPP")) Then
                                        If DtTable.Rows(0)("DT_LABOURSUPP") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Labour support</td>")
                                            sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_LABOURSUPPREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_EARLYDISCHARGE")) Then
                                        If DtTable.Rows(0)("DT_EARLYDISCHARGE") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Early discharge</td>")
                                            sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_EARLYDISCHARGEREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    ' The circumcision row mirrors its flag test: it appears
                                    ' whenever the remark text is non-empty, and the remark is
                                    ' both the condition and the printed value.
                                    If Not IsDBNull(DtTable.Rows(0)("DT_CIRCUMREM")) Then
                                        If DtTable.Rows(0)("DT_CIRCUMREM").ToString() <> "" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Circumcision</td>")
                                            sb.AppendLine("<td colspan='3'>:" & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_CIRCUMREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("DT_ROOM")) Then
                                        If DtTable.Rows(0)("DT_ROOM") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Room -in</td>")
                                            sb.AppendLine("<td colspan='3'>: " & HttpUtility.HtmlEncode(DtTable.Rows(0)("DT_ROOMREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If
                                    If Not IsDBNull(DtTable.Rows(0)("ANC_DTOTHER")) Then
                                        If DtTable.Rows(0)("ANC_DTOTHER") = "Y" Then
                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td>Others</td>")
                                            ' The Others topic is flagged by ANC_DTOTHER, but its
                                            ' remark is read from ANC_DTOTHERSREM. Keep that
                                            ' column name when editing this row.
                                            sb.AppendLine("<td colspan='3'>:" & HttpUtility.HtmlEncode(DtTable.Rows(0)("ANC_DTOTHERSREM") & "") & "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                    End If

                                End If

                                ' These closing tags match the notes table and wrappers opened
                                ' just inside the LMP gate. Both sides must stay inside the gate
                                ' for the markup to stay balanced.
                                sb.AppendLine("</table>")
                                sb.AppendLine("</div>")
                                sb.AppendLine("</div>")
                                sb.AppendLine("</td>")
                                sb.AppendLine("</tr>")
                            End If
                            'Obstetrics remark
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td>")
                            ' This wrapper opens the obstetric remarks box and is closed only
                            ' after the investigation table, so both tables print inside one
                            ' bordered box.
                            sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder  W98'>")
                            sb.AppendLine("<h4>Obstetrics Remarks</h4>")
                            sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-top: 2px;'>")
                            Dim dtObstetricsRem As New DataTable
                            ' Remarks are loaded with zeros and the patient number only, so the
                            ' same remarks table is repeated under every visit in the loop.
                            dtObstetricsRem = ANTBLL.LoadObstetricsRemarks(0, Request("PT_NO"), 0)
                            ' When there are no remark rows the table is skipped, but the box and
                            ' its heading are still printed, followed by the investigation table.
                            If dtObstetricsRem.Rows.Count > 0 Then
                                ' The header cells use the TableData class rather than TableHead.
                                ' The header has seventeen cells, matching the seventeen cells of
                                ' each data row.
                                sb.AppendLine("<table id='tblantObtetricsRem' class='TableData  TableDataHover CommonTable' cellspacing='0' cellpadding='5' style='width:100%;'>")
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td class='TableData'>Sl.No</td>")
                                sb.AppendLine("<td class='TableData'> Date</td>")
                                sb.AppendLine("<td class='TableData'> Blood Group</td>")
                                sb.AppendLine("<td class='TableData'> Haemoglobin</td>")
                                sb.AppendLine("<td class='TableData'> Urine</td>")
                                sb.AppendLine("<td class='TableData'> RBS</td>")
                                sb.AppendLine("<td class='TableData'> GCT</td>")
                                sb.AppendLine("<td class='TableData'> GTT</td>")
                                sb.AppendLine("<td class='TableData'> HBSAG</td>")
                                sb.AppendLine("<td class='TableData'> HIV</td>")
                                sb.AppendLine("<td class='TableData'> VRDL</td>")
                                sb.AppendLine("<td class='TableData'> TSH</td>")
                                sb.AppendLine("<td class='TableData'> Platelet</td>")
                                sb.AppendLine("<td class='TableData'> HCV</td>")
                                sb.AppendLine("<td class='TableData'> HBA<sub>1</sub>C</td>")
                                sb.AppendLine("<td class='TableData'> FBS</td>")
                                sb.AppendLine("<td class='TableData'> PPBS</td>")
                                sb.AppendLine("</tr>")
                                Dim ObsRemIndex As Integer = 0
                                For Each drRem As DataRow In dtObstetricsRem.Rows
                                    sb.AppendLine("<tr>")
                                    ObsRemIndex = ObsRemIndex + 1
                                    sb.AppendLine("<td class='TableData'>" & ObsRemIndex & "</td>")
                                    ' Each remark column goes through ToString, which gives empty
                                    ' text for DBNull, so no null checks are needed in this loop.
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORD_Date").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_BloodGroup").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_Haemoglobin").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_Urine").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_RBS").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_GCT").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_GTT").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_HBSAG").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_HIV").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_VRDL").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_TSH").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_Platelet").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_HCV").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_HBA1C").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_FBS").ToString & "</td>")
                                    sb.AppendLine("<td class='TableData'>" & drRem("ORC_PPBS").ToString & "</td>")
                                    sb.AppendLine("</tr>")
                                Next
                                sb.AppendLine("</table>")
                            End If

                            ' The investigation table is always printed. Its review and DM/NIPT
                            ' rows appear even when empty, because ToString turns DBNull into
                            ' blank text.
                            sb.AppendLine("<table id='tblantinvgst' class='TableData  TableDataHover CommonTable' cellspacing='0' cellpadding='5' style='width:100%;'>")
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td style='width:15%;'>Investigation Remarks :</td>")
                            sb.AppendLine("<td style='width:85%;'>" & DtTable.Rows(0)("ANC_REVIEW").ToString() & "</td>")
                            sb.AppendLine("</tr>")
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td style='width:15%;'>DM/NIPT :</td>")
                            sb.AppendLine("<td style='width:85%;'>" & DtTable.Rows(0)("ACC_NIPT").ToString() & "</td>")
                            sb.AppendLine("</tr>")
                            ' Each vaccine row appears only when its date is non-null, and the
                            ' date is printed as dd/MM/yyyy through Gen.GetDateString.
                            If Not IsDBNull(DtTable.Rows(0)("AND_TD1")) Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td>TD<sub>1</sub></td>")
                                sb.AppendLine("<td>" + Gen.GetDateString(DtTable.Rows(0)("AND_TD1"), "dd/MM/yyyy") + "</td>")
                                sb.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(DtTable.Rows(0)("AND_TD2")) Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td>TD<sub>2</sub></td>")
                                sb.AppendLine("<td>" + Gen.GetDateString(DtTable.Rows(0)("AND_TD2"), "dd/MM/yyyy") + "</td>")
                                sb.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(DtTable.Rows(0)("AND_TDAP")) Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td>TDAP</td>")
                                sb.AppendLine("<td>" + Gen.GetDateString(DtTable.Rows(0)("AND_TDAP"), "dd/MM/yyyy") + "</td>")
                                sb.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(DtTable.Rows(0)("AND_ANTID")) Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td>ANTINATAL ANTI D</td>")
                                sb.AppendLine("<td>" + Gen.GetDateString(DtTable.Rows(0)("AND_ANTID"), "dd/MM/yyyy") + "</td>")
                                sb.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(DtTable.Rows(0)("AND_INFLUVAC")) Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td>INFLUVAC</td>")
                                sb.AppendLine("<td>" + Gen.GetDateString(DtTable.Rows(0)("AND_INFLUVAC"), "dd/MM/yyyy") + "</td>")
                                sb.AppendLine("</tr>")
                            End If
                            sb.AppendLine("</table>")
                            sb.AppendLine("</div>")
                            sb.AppendLine("</div>")
                            sb.AppendLine("</td>")
                            sb.AppendLine("</tr>")
                            ' Or evaluates all six checks, and any one non-null USG column opens
                            ' the block. Each column then gets its own row.
                            If Not IsDBNull(DtTable.Rows(0)("ANC_USG1")) Or Not IsDBNull(DtTable.Rows(0)("ANC_USG2")) Or Not IsDBNull(DtTable.Rows(0)("ANC_USG3")) Or Not IsDBNull(DtTable.Rows(0)("ANC_USG4")) Or Not IsDBNull(DtTable.Rows(0)("ANC_USG5")) Or Not IsDBNull(DtTable.Rows(0)("ANC_USG6")) Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td>")
                                sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder  W98'>")
                                sb.AppendLine("<h4>USG</h4>")
                                sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-top: 2px;'>")
                                sb.AppendLine("<table id='tblantUSG' class='TableData  TableDataHover CommonTable' cellspacing='0' cellpadding='5' style='width:100%;'>")
                                If Not IsDBNull(DtTable.Rows(0)("ANC_USG1")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td style='width:15%;'>1<sup>st</sup></td>")
                                    ' The label cell is fixed at 15% width and the value takes the
                                    ' rest. The rows after it inherit this layout from the first
                                    ' row.
                                    sb.AppendLine("<td style='width:85%;'>" & DtTable.Rows(0)("ANC_USG1") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_USG2")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>2<sup>st</sup></td>")
                                    sb.AppendLine("<td>" & DtTable.Rows(0)("ANC_USG2") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_USG3")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>3<sup>st</sup></td>")
                                    sb.AppendLine("<td>" & DtTable.Rows(0)("ANC_USG3") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_USG4")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>4<sup>st</sup></td>")
                                    sb.AppendLine("<td>" & DtTable.Rows(0)("ANC_USG4") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_USG5")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>5<sup>st</sup></td>")
                                    sb.AppendLine("<td>" & DtTable.Rows(0)("ANC_USG5") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_USG6")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>6<sup>st</sup></td>")
                                    sb.AppendLine("<td>" & DtTable.Rows(0)("ANC_USG6") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If


                                sb.AppendLine("</table>")
                                sb.AppendLine("</div>")
                                sb.AppendLine("</div>")
                                sb.AppendLine("</td>")
                                sb.AppendLine("</tr>")
                            End If

                            ' ToString turns DBNull into empty text, so these "Y" comparisons need
                            ' no IsDBNull guards. The diet section opens when any of the listed
                            ' flags is "Y".
                            If DtTable.Rows(0)("ANC_ANTENATALDIET").ToString() = "Y" Or DtTable.Rows(0)("ANC_POSTNATALDIET").ToString() = "Y" Or DtTable.Rows(0)("ANC_POSTNATALDIET").ToString() = "Y" Or DtTable.Rows(0)("ANC_DIABETICDIET").ToString() = "Y" Or DtTable.Rows(0)("ANC_PCOSDIET").ToString() = "Y" Or DtTable.Rows(0)("ANC_IRONRICHDIET").ToString() = "Y" Or DtTable.Rows(0)("ANC_LOWSODIUM").ToString() = "Y" Or DtTable.Rows(0)("ANC_LOWCHOLESTROL").ToString() = "Y" Or DtTable.Rows(0)("ANC_NORMALDIET").ToString() = "Y" Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td>")
                                sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder  W98'>")
                                sb.AppendLine("<h4>Therapeutic Diet</h4>")
                                sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-top: 2px;'>")
                                sb.AppendLine("<table id='tblantTherapeuticDiet' class='TableData  TableDataHover CommonTable' cellspacing='0' cellpadding='5' style='width:100%;'>")
                                ' Inside the section, the rows print in this fixed order, whatever
                                ' order the opening condition lists the flags in.
                                If DtTable.Rows(0)("ANC_NORMALDIET").ToString() = "Y" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td colspan='2'>Normal Diet</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If DtTable.Rows(0)("ANC_ANTENATALDIET").ToString() = "Y" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td colspan='2'>Antenatal Diet</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If DtTable.Rows(0)("ANC_POSTNATALDIET").ToString() = "Y" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td colspan='2' >Post Natal Diet</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If DtTable.Rows(0)("ANC_DIABETICDIET").ToString() = "Y" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td colspan='2'>Diabetic Diet</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If DtTable.Rows(0)("ANC_PCOSDIET").ToString() = "Y" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td colspan='2'>PCOS Diet</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If DtTable.Rows(0)("ANC_IRONRICHDIET").ToString() = "Y" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td colspan='2'>Iron Rich Diet</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If DtTable.Rows(0)("ANC_LOWSODIUM").ToString() = "Y" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td colspan='2'>Low Sodium</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If DtTable.Rows(0)("ANC_LOWCHOLESTROL").ToString() = "Y" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td colspan='2'>Low Cholestrol</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If DtTable.Rows(0)("ANC_HIGHPROTEIN").ToString() = "Y" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td colspan='2'>High Protein Diet</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                sb.AppendLine("</table>")
                                sb.AppendLine("</div>")
                                sb.AppendLine("</div>")
                                sb.AppendLine("</td>")
                                sb.AppendLine("</tr>")
                            End If

                            ' The counseling and follow-up rows sit in a plain content box with no
                            ' heading. The box opens when either field is non-null.
                            If Not IsDBNull(DtTable.Rows(0)("ANC_COUNSELING")) Or Not IsDBNull(DtTable.Rows(0)("ANC_FOLLOWUP")) Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td>")
                                sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-top: 2px;'>")
                                sb.AppendLine("<table id='tblantUSG' class='TableData  TableDataHover CommonTable' cellspacing='0' cellpadding='5' style='width:100%;'>")
                                If Not IsDBNull(DtTable.Rows(0)("ANC_COUNSELING")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td style='width:15%;'>Counseling</td>")
                                    sb.AppendLine("<td style='width:85%;'>" & DtTable.Rows(0)("ANC_COUNSELING") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                If Not IsDBNull(DtTable.Rows(0)("ANC_FOLLOWUP")) Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td style='width:15%;'>Review/Follow up </td>")
                                    sb.AppendLine("<td style='width:85%;'>" & DtTable.Rows(0)("ANC_FOLLOWUP") & "</td>")
                                    sb.AppendLine("</tr>")
                                End If
                                sb.AppendLine("</table>")
                                sb.AppendLine("</div>")
                                sb.AppendLine("</td>")
                                sb.AppendLine("</tr>")
                            End If
                        End With
                    End If

                    'GYNAECOLOGY
                    If dtSearch IsNot Nothing AndAlso dtSearch.Rows.Count > 0 Then
                        ' Inside this With block, .Rows(0) refers to the first row of the search
                        ' result, not to the visit row of the current pass. Every pass therefore
                        ' reads the same gynaecology values.
                        With dtSearch
                            ' The first assignment resets strGYN for this pass. The heading and
                            ' the Nutrition and Therapeutic Diet rows are always written, even
                            ' when every other field is blank.
                            strGYN = "<tr>"
                            strGYN = strGYN + "<td>"
                            strGYN = strGYN + "                       <div class='SubText'>"
                            strGYN = strGYN + "                           GYNAECOLOGY</div>"
                            strGYN = strGYN + "  <div id='divGynaecologyant' style='width: 100%; padding: 10px; box-sizing: border-box;color: black;'>"
                            strGYN = strGYN + "                  <table style='width: 100%;'>"
                            strGYN = strGYN + "                      <tr>"
                            strGYN = strGYN + "                          <td style='width:20%;'>"
                            strGYN = strGYN + "                             "
                            strGYN = strGYN + "                          </td>"
                            strGYN = strGYN + "                          <td style='width:80%;'></td>"
                            strGYN = strGYN + "                      </tr>"

                            ' Trimming before the comparison means a value made only of whitespace
                            ' counts as empty and its row is skipped. The untrimmed value is what
                            ' gets printed.
                            If .Rows(0)("ANC_GYNBREAST").ToString.Trim <> "" Then
                                strGYN = strGYN + "                      <tr>"
                                strGYN = strGYN + "                          <td>"
                                strGYN = strGYN + "                              Breast"
                                strGYN = strGYN + "                          </td>"
                                strGYN = strGYN + "                          <td>" + .Rows(0)("ANC_GYNBREAST").ToString + "</td>"
                                strGYN = strGYN + "                      </tr>"
                            End If

                            If .Rows(0)("ANC_GYNPERABDOMEN").ToString.Trim <> "" Then
                                strGYN = strGYN + "                      <tr>"
                                strGYN = strGYN + "                          <td>"
                                strGYN = strGYN + "                              Per Abdomen"
                                strGYN = strGYN + "                          </td>"
                                strGYN = strGYN + "                          <td>" + .Rows(0)("ANC_GYNPERABDOMEN").ToString + "</td>"
                                strGYN = strGYN + "                      </tr>"
                            End If

                            If .Rows(0)("ANC_GYNSUI").ToString.Trim <> "" Then
                                strGYN = strGYN + "                      <tr>"
                                strGYN = strGYN + "                          <td>"
                                strGYN = strGYN + "                              SUI"
                                strGYN = strGYN + "                          </td>"
                                ' SUI maps A to Absent and P to Present, and any other non-blank
                                ' value leaves an empty cell. IIf evaluates all of its arguments,
                                ' which is harmless because they are plain strings.
                                strGYN = strGYN + "                          <td>" & IIf(.Rows(0)("ANC_GYNSUI").ToString = "A", "Absent", IIf(.Rows(0)("ANC_GYNSUI").ToString = "P", "Present", "")) & "</td>"
                                strGYN = strGYN + "                      </tr>"
                            End If

                            If .Rows(0)("ANC_GYNVULVA").ToString.Trim <> "" Then
                                strGYN = strGYN + "                      <tr>"
                                strGYN = strGYN + "                          <td>"
                                strGYN = strGYN + "                              Vulva"
                                strGYN = strGYN + "                          </td>"
                                strGYN = strGYN + "                          <td>" + .Rows(0)("ANC_GYNVULVA").ToString + "</td>"
                                strGYN = strGYN + "                      </tr>"
                            End If

                            If .Rows(0)("ANC_GYNVAGINA").ToString.Trim <> "" Then
                                strGYN = strGYN + "                      <tr>"
                                strGYN = strGYN + "                          <td>"
                                strGYN = strGYN + "                              Vagina"
                                strGYN = strGYN + "                          </td>"
                                strGYN = strGYN + "                          <td>" + .Rows(0)("ANC_GYNVAGINA").ToString + "</td>"
                                strGYN = strGYN + "                      </tr>"
                            End If

                            If .Rows(0)("ANC_GYNSPECULAUM").ToString.Trim <> "" Then
                                strGYN = strGYN + "                      <tr>"
                                strGYN = strGYN + "                          <td>"
                                strGYN = strGYN + "                              Per Speculum"
                                strGYN = strGYN + "                          </td>"
                                strGYN = strGYN + "                          <td>" + .Rows(0)("ANC_GYNSPECULAUM").ToString + "</td>"
                                strGYN = strGYN + "                      </tr>"
                            End If

                            If .Rows(0)("ANC_GYNVIGINALEXAM").ToString.Trim <> "" Then
                                strGYN = strGYN + "                      <tr>"
                                strGYN = strGYN + "                          <td>"
                                strGYN = strGYN + "                              Per Vaginal Examination"
                                strGYN = strGYN + "                          </td>"
                                strGYN = strGYN + "                          <td>" + .Rows(0)("ANC_GYNVIGINALEXAM").ToString + "</td>"
                                strGYN = strGYN + "                      </tr>"
                            End If

                            If .Rows(0)("ANC_GYNFORCINES").ToString.Trim <> "" Then
                                strGYN = strGYN + "                      <tr>"
                                strGYN = strGYN + "                          <td>"
                                strGYN = strGYN + "                              Forcines"
                                strGYN = strGYN + "                          </td>"
                                strGYN = strGYN + "                          <td>" + .Rows(0)("ANC_GYNFORCINES").ToString + "</td>"
                                strGYN = strGYN + "                      </tr>"
                            End If

                            If .Rows(0)("ANC_GYNDIAGNOSIS").ToString.Trim <> "" Then
                                strGYN = strGYN + "                      <tr>"
                                strGYN = strGYN + "                          <td>"
                                strGYN = strGYN + "                              Diagnosis"
                                strGYN = strGYN + "                          </td>"
                                ' The gynaecology diagnosis and special comments are HTML-encoded
                                ' before they are inserted.
                                strGYN = strGYN + "                          <td>" + HttpUtility.HtmlEncode(.Rows(0)("ANC_GYNDIAGNOSIS").ToString) + "</td>"
                                strGYN = strGYN + "                      </tr>"
                            End If

                            If .Rows(0)("ANC_GYNSPCOMMENTS").ToString.Trim <> "" Then
                                strGYN = strGYN + "                      <tr>"
                                strGYN = strGYN + "                          <td>"
                                strGYN = strGYN + "                              Special Comments"
                                strGYN = strGYN + "                          </td>"
                                strGYN = strGYN + "                          <td>" + HttpUtility.HtmlEncode(.Rows(0)("ANC_GYNSPCOMMENTS").ToString) + "</td>"
                                strGYN = strGYN + "                      </tr>"
                            End If

                            If .Rows(0)("ANC_GYNADVICE").ToString.Trim <> "" Then
                                strGYN = strGYN + "                      <tr>"
                                strGYN = strGYN + "                          <td>"
                                strGYN = strGYN + "                              Advice"
                                strGYN = strGYN + "                          </td>"
                                strGYN = strGYN + "                          <td>" + .Rows(0)("ANC_GYNADVICE").ToString + "</td>"
                                strGYN = strGYN + "                      </tr>"
                            End If


                            If .Rows(0)("ANC_GYNFOLLOWUP").ToString.Trim <> "" Then
                                strGYN = strGYN + "                      <tr>"
                                strGYN = strGYN + "                          <td>"
                                strGYN = strGYN + "                              Follow up"
                                strGYN = strGYN + "                          </td>"
                                strGYN = strGYN + "                          <td>" + .Rows(0)("ANC_GYNFOLLOWUP").ToString + "</td>"
                                strGYN = strGYN + "                      </tr>"
                            End If

                            ' The Nutrition row is always present. Its inner table gets one cell
                            ' per status flag equal to "Y", so with no flags set it holds an empty
                            ' row.
                            strGYN = strGYN + "                      <tr>"
                            strGYN = strGYN + "                          <td>"
                            strGYN = strGYN + "                              Nutrition"
                            strGYN = strGYN + "                          </td>"
                            strGYN = strGYN + "                          <td>"
                            strGYN = strGYN + "                                   <table style='width: 100%;' class='CommonTable' cellspacing='0' cellpadding='5'>"
                            strGYN = strGYN + "                                       <tr>"

                            If .Rows(0)("ANC_GYNWELLBUILT").ToString = "Y" Then
                                strGYN = strGYN + "                                           <td style='width: 15%;'> Well Built</td>"
                            End If
                            If .Rows(0)("ANC_GYNUnderWeight").ToString = "Y" Then
                                strGYN = strGYN + "                                           <td style='width: 15%;'> Under Weight</td>"
                            End If
                            If .Rows(0)("ANC_GYNOverWeight").ToString = "Y" Then
                                strGYN = strGYN + "                                           <td style='width: 15%;'> Over Weight</td>"
                            End If
                            If .Rows(0)("ANC_GYNObese").ToString = "Y" Then
                                strGYN = strGYN + "                                           <td style='width: 15%;'> Obese</td>"
                            End If
                            If .Rows(0)("ANC_GYNMorbidObese").ToString = "Y" Then
                                strGYN = strGYN + "                                           <td style='width: 15%;'> Morbid Obese</td>"
                            End If
                            strGYN = strGYN + "                                       </tr>"
                            strGYN = strGYN + "                                   </table>"
                            strGYN = strGYN + "                          </td>"
                            strGYN = strGYN + "                      </tr>"

                            strGYN = strGYN + "                      <tr>"
                            strGYN = strGYN + "                          <td>"
                            strGYN = strGYN + "                              Therapeutic Diet"
                            strGYN = strGYN + "                          </td>"
                            strGYN = strGYN + "                          <td>"
                            strGYN = strGYN + "                                   <table style='width: 100%;' class='CommonTable' cellspacing='0' cellpadding='5'>"
                            strGYN = strGYN + "                                       <tr>"
                            ' Diet flags add cells left to right in this fixed order. A flag that
                            ' is missing or not "Y" adds nothing.
                            If .Rows(0)("ANC_GYNNORMALDIET").ToString = "Y" Then
                                strGYN = strGYN + "                                           <td style='padding-right:5px;'> Normal Diet</td>"
                            End If

                            If .Rows(0)("ANC_GYNDiabeticDiet").ToString = "Y" Then
                                strGYN = strGYN + "                                           <td style='padding-right:5px;'> Diabetic Diet</td>"
                            End If

                            If .Rows(0)("ANC_GYNIronRich").ToString = "Y" Then
                                strGYN = strGYN + "                                           <td style='padding-right:5px;'> Iron Rich Diet</td>"
                            End If

                            If .Rows(0)("ANC_GYNRenalDiet").ToString = "Y" Then
                                strGYN = strGYN + "                                           <td style='padding-right:5px;'> Renal Diet</td>"
                            End If

                            If .Rows(0)("ANC_GYNHighSodium").ToString = "Y" Then
                                strGYN = strGYN + "                                           <td style='padding-right:5px;'> High Sodium</td>"
                            End If

                            If .Rows(0)("ANC_GYNHighProtein").ToString = "Y" Then
                                strGYN = strGYN + "                                           <td style='padding-right:5px;'>High Protein Diet</td>"
                            End If
                            If .Rows(0)("ANC_GYNLowFat").ToString = "Y" Then
                                strGYN = strGYN + "                                           <td style='padding-right:5px;'> Low Fat Low Cholestrol Diet</td>"
                            End If
                            If .Rows(0)("ANC_GYNLowPurine").ToString = "Y" Then
                                strGYN = strGYN + "                                           <td style='padding-right:5px;'>Low Purine Diet</td>"
                            End If
                            If .Rows(0)("ANC_GYNPCODiet").ToString = "Y" Then
                                strGYN = strGYN + "                                           <td style='padding-right:5px;'> PCOS Diet</td>"
                            End If

                            strGYN = strGYN + "                                       </tr>"
                            strGYN = strGYN + "                                   </table>"
                            strGYN = strGYN + "                          </td>"
                            strGYN = strGYN + "                      </tr>"

                            strGYN = strGYN + "                  </table>"
                            strGYN = strGYN + "              </div>"
                            strGYN = strGYN + "</td>"
                            strGYN = strGYN + "</tr>"

                            ' The finished gynaecology string is appended to sb once per visit
                            ' pass, after the notes-based sections.
                            sb.AppendLine(strGYN)
                        End With
                    End If
                    ' The note row is cleared at the end of the pass. DtTable is reassigned at the
                    ' start of the next pass regardless.
                    DtTable.Clear()
                Next
                ' This closes the outer table opened before the loop. It runs only when at least
                ' one visit was found, matching the opening tag.
                sb.AppendLine("</table>")
                ' All visit blocks replace [Details] in one step.
                stDetails = stDetails.Replace("[Details]", sb.ToString())
            Else
                stDetails = stDetails.Replace("[Details]", "")
            End If

            ' strInfert is reset here, so the [Infertility] content depends only on the query
            ' below.
            strInfert = ""

            Dim infertility As New InfertilityBLL
            Dim dInfFromDate, dInfToDate As Date

            ' This RANGEWISE test does not require both dates to be present, unlike the antenatal
            ' branch. Request lookups ignore key case, so Todate here and ToDate above read the
            ' same value.
            If Request("CallFrom") = "RANGEWISE" Then
                Gen.ConvertToDate(Request("Fromdate"), dInfFromDate, "dd/MM/yyyy")
                Gen.ConvertToDate(Request("Todate"), dInfToDate, "dd/MM/yyyy")
                ' The range query is filtered by the patient number, the parsed bounds and the
                ' request's DoCode.
                dtOPDetails = infertility.GetInfertilityDatabyDate(Request("pt_no"), dInfFromDate, dInfToDate, Request("DoCode"))
            ElseIf Request("CallFrom") = "SHOWALL" Then
                ' SHOWALL passes Nothing for both bounds, with the same patient and DoCode filters
                ' as the range query.
                dtOPDetails = infertility.GetInfertilityDatabyDate(Request("pt_no"), Nothing, Nothing, Request("DoCode"))
            Else
                ' The Else branch covers VISITWISE and any other or missing CallFrom value. It
                ' queries by VisitNo and opn_key from the request instead of a date range.
                dtOPDetails = infertility.GetInfertilityData(Request("pt_no"), Request("VisitNo"), Request("opn_key"), Request("DoCode"))
            End If

            ' With no rows, strInfert stays empty and the [Infertility] placeholder is removed
            ' from the template.
            If dtOPDetails.Rows.Count > 0 Then

                ' The INFERTILITY heading is written once, before the per-record loop.
                strInfert = strInfert + "<div class='SubText'>INFERTILITY</div>"
                ' Each infertility row becomes one complete block. The loop runs from index 0 to
                ' Count - 1, so every returned record is printed.
                For dtOP As Integer = 0 To dtOPDetails.Rows.Count - 1
                    ' The dated sub-heading is added only in the RANGEWISE and SHOWALL modes,
                    ' where several records can appear and need telling apart.
                    If Request("CallFrom") = "RANGEWISE" Or Request("CallFrom") = "SHOWALL" Then
                        ' The invariant culture makes the slashes in dd/MM/yyyy print literally. A
                        ' null VSD_DATE gives an empty heading, because the If operator skips the
                        ' CType.
                        strInfert = strInfert + "<br/><br/><div class='SubText'> " & If(IsDBNull(dtOPDetails.Rows(dtOP)("VSD_DATE")), "", CType(dtOPDetails.Rows(dtOP)("VSD_DATE"), Date).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)) & "</div><br />"
                    End If

                    strInfert = strInfert + "   <div id='divInfertility' style='width: 100%; padding: 10px;"
                    strInfert = strInfert + "                       box-sizing: border-box;'>"

                    strInfert = strInfert + "                       <table style='width: 100%;'>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   Chief Complaints"
                    strInfert = strInfert + "                               </td>"
                    ' These text fields are printed as stored, and ToString gives blank cells for
                    ' DBNull.
                    strInfert = strInfert + "                               <td style='width: 80%;'>" + dtOPDetails.Rows(dtOP)("IFC_CHIEFCOMPLAINT").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Married Life"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_MARRIEDLIFR").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Medical History"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_MEDICALHISTORY").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Surgical History"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_SURGICALHISTORY").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Previous Infertility Treatment"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_PREVTREATMENT").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                       </table>"

                    strInfert = strInfert + "                       <div class='SubText'>"
                    strInfert = strInfert + "                           MENSTRUAL HISTORY</div>"
                    strInfert = strInfert + "                       <table style='width: 100%;'>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   LMP"
                    strInfert = strInfert + "                               </td>"
                    ' LMP and PMP each print as dd/MM/yyyy when present and as an empty cell
                    ' otherwise, so the row always keeps its second cell.
                    If Not IsDBNull(dtOPDetails.Rows(dtOP)("IFD_LMP")) Then
                        strInfert = strInfert + "                               <td>" + Gen.GetDateString(dtOPDetails.Rows(dtOP)("IFD_LMP"), "dd/MM/yyyy") + "</td>"
                    Else
                        strInfert = strInfert + "                               <td></td>"
                    End If
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   PMP"
                    strInfert = strInfert + "                               </td>"
                    If Not IsDBNull(dtOPDetails.Rows(dtOP)("IFD_PMP")) Then
                        strInfert = strInfert + "                               <td>" + Gen.GetDateString(dtOPDetails.Rows(dtOP)("IFD_PMP"), "dd/MM/yyyy") + "</td>"
                    Else
                        strInfert = strInfert + "                               <td></td>"
                    End If

                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                       </table>"

                    strInfert = strInfert + "                       <div class='SubText'>"
                    strInfert = strInfert + "                           CYCLES</div>"
                    strInfert = strInfert + "                       <table style='width: 100%;'>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>" & IIf(dtOPDetails.Rows(dtOP)("IFC_CYCLE").ToString = "R", "Regular", IIf(dtOPDetails.Rows(dtOP)("IFC_CYCLE").ToString = "I", "Irregular", "")) & "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Remarks"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + HttpUtility.HtmlEncode(dtOPDetails.Rows(dtOP)("IFC_CYCLEREMARKS").ToString) + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                       </table>"

                    strInfert = strInfert + "                       <div class='SubText'>"
                    strInfert = strInfert + "                           OBSTETRICS HISTORY</div>"
                    strInfert = strInfert + "                       <table style='width: 100%;'>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   P"
                    strInfert = strInfert + "                               </td>"
                    ' The P, L, A and E counts are printed as stored, each in its own labelled
                    ' row.
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFN_P").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   L"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFN_L").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   A"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFN_A").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   E"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFN_E").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                       </table>"

                    strInfert = strInfert + "                       <table style='width: 100%;'>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   LCB"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_LCB").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Family History"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_FAMILYHISTORY").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Drug History"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_DRUGHISTORY").ToString + " </td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                       </table>"

                    strInfert = strInfert + "                       <div class='SubText'>"
                    strInfert = strInfert + "                           DETAILS OF HUSBAND</div>"
                    strInfert = strInfert + "                       <table style='width: 100%;'>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   Age"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IN_HUSAGE").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Smoking"
                    strInfert = strInfert + "                               </td>"
                    ' Smoking maps Y to Yes and N to No, and anything else prints blank.
                    strInfert = strInfert + "                               <td>" & IIf(dtOPDetails.Rows(dtOP)("IFC_SMOKING").ToString = "Y", "Yes", IIf(dtOPDetails.Rows(dtOP)("IFC_SMOKING").ToString = "N", "No", "")) & "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Remarks"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + HttpUtility.HtmlEncode(dtOPDetails.Rows(dtOP)("IFC_INFERTREMARKS").ToString) + " </td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Alcoholic"
                    strInfert = strInfert + "                               </td>"
                    ' Alcohol status maps A to Alcoholic, N to Non-Alcoholic and O to Occasional,
                    ' and any other value prints blank.
                    strInfert = strInfert + "                               <td>" & IIf(dtOPDetails.Rows(dtOP)("IFC_ALCOHOLIC").ToString = "A", "Alcoholic", IIf(dtOPDetails.Rows(dtOP)("IFC_ALCOHOLIC").ToString = "N", "Non-Alcoholic", IIf(dtOPDetails.Rows(dtOP)("IFC_ALCOHOLIC").ToString = "O", "Occasional", ""))) & "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Past Medical History"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_PASTMEDHISTORY").ToString + " </td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Past Surgical History"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_PASTSURGHISTORY").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                       </table>"

                    strInfert = strInfert + "                       <div class='SubText'>"
                    strInfert = strInfert + "                           SEXUAL FUNCTION</div>"
                    strInfert = strInfert + "                       <table style='width: 100%;'>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   Dyspareunia"
                    strInfert = strInfert + "                               </td>"
                    ' Dyspareunia, coital dysfunction and knowledge of the fertile period all use
                    ' the same A = Absent, P = Present mapping, with blank for any other value.
                    strInfert = strInfert + "                               <td>" & IIf(dtOPDetails.Rows(dtOP)("IFC_DYSPAREUNIA").ToString = "A", "Absent", IIf(dtOPDetails.Rows(dtOP)("IFC_DYSPAREUNIA").ToString = "P", "Present", "")) & "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Coital dysfunction"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" & IIf(dtOPDetails.Rows(dtOP)("IFC_COITALDYSINFUNCTION").ToString = "A", "Absent", IIf(dtOPDetails.Rows(dtOP)("IFC_COITALDYSINFUNCTION").ToString = "P", "Present", "")) & "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Knowledge of fertile period"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" & IIf(dtOPDetails.Rows(dtOP)("IFC_KNOWLEDGE").ToString = "A", "Absent", IIf(dtOPDetails.Rows(dtOP)("IFC_KNOWLEDGE").ToString = "P", "Present", "")) & "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                       </table>"

                    strInfert = strInfert + "                       <div class='SubText'>"
                    strInfert = strInfert + "                           CLINICAL EVALUATION</div>"
                    strInfert = strInfert + "                       <table style='width: 100%;'>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   Weight"
                    strInfert = strInfert + "                               </td>"
                    ' The weight and height cells append their units directly, so a blank weight
                    ' still prints " kg".
                    strInfert = strInfert + "                               <td style='width: 10%;'>" + dtOPDetails.Rows(dtOP)("IFN_WEIGHT").ToString + " kg</td>"
                    strInfert = strInfert + "                               <td style='width: 15%;'>"
                    strInfert = strInfert + "                                   Height "
                    strInfert = strInfert + "                                   " + dtOPDetails.Rows(dtOP)("IFN_HEIGHT").ToString + " cm"
                    strInfert = strInfert + "                               </td>"
                    ' BSA and BMI are reset for every record, so a record without measurements
                    ' shows 0.00 rather than the previous record's value.
                    Dim BSA As Double = 0
                    Dim BMI As Double = 0

                    ' Both measurements must parse above zero, and Val returns 0 for empty or
                    ' non-numeric text, so a missing value leaves BMI at 0 and prints 0.00. And
                    ' evaluates both sides, which is harmless here.
                    If Val(dtOPDetails.Rows(dtOP)("IFN_WEIGHT").ToString()) > 0 And Val(dtOPDetails.Rows(dtOP)("IFN_HEIGHT").ToString()) > 0 Then
                        ' BSA holds the height in metres, squared. A height of 160 gives 1.6 × 1.6
                        ' = 2.56.
                        BSA = (Val(dtOPDetails.Rows(dtOP)("IFN_HEIGHT").ToString()) / 100) * (Val(dtOPDetails.Rows(dtOP)("IFN_HEIGHT").ToString()) / 100)
                        ' BMI is the weight divided by that squared height. A weight of 60 with
                        ' the 2.56 above gives 23.4375.
                        BMI = Val(dtOPDetails.Rows(dtOP)("IFN_WEIGHT").ToString()) / BSA
                    End If
                    strInfert = strInfert + "                               <td style='width: 55%;'>"
                    strInfert = strInfert + "                                   BMI"
                    ' FormatNumber rounds to two decimals using the current culture's separators,
                    ' so 23.4375 prints as 23.44.
                    strInfert = strInfert + "                                  " + FormatNumber(BMI, 2) + "  (kg/m<sup>2</sup>)"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                           </tr>"

                    strInfert = strInfert + "                       </table>"

                    strInfert = strInfert + "                       <table style='width: 100%;'>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   General Examination"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_GENERALEXAM").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   Breast Examination"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_BREASTEXAM").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   Abdominal Examination"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_ABDOMINALEXAM").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                       </table>"

                    strInfert = strInfert + "                       <div class='SubText'>"
                    strInfert = strInfert + "                           LOCAL EXAMINATION</div>"
                    strInfert = strInfert + "                       <table style='width: 100%;'>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   SUI"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" & IIf(dtOPDetails.Rows(dtOP)("IFC_SUI").ToString = "A", "Absent", IIf(dtOPDetails.Rows(dtOP)("IFC_SUI").ToString = "P", "Present", "")) & "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Remarks"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + HttpUtility.HtmlEncode(dtOPDetails.Rows(dtOP)("IFC_LOCALREMARKS").ToString) + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Vulva"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_VULVA").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Vagina"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_VAGINA").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Per Speculum"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_PERSPECULUM").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Per Vaginal Examination"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_PERVIGINALEXAM").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                       </table>"

                    strInfert = strInfert + "                       <div class='SubText'>"
                    strInfert = strInfert + "                           INVESTIGATIONS</div>"
                    strInfert = strInfert + "                       <table style='width: 100%;'>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   Blood"
                    strInfert = strInfert + "                               </td>"
                    ' The investigation grid uses six cells per row, alternating label and value.
                    strInfert = strInfert + "                               <td style='width: 20%;'>" + dtOPDetails.Rows(dtOP)("IFC_BLOOD").ToString + "</td>"
                    strInfert = strInfert + "                               <td style='width: 10%; text-align: right;'>"
                    strInfert = strInfert + "                                   Urine"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>" + dtOPDetails.Rows(dtOP)("IFC_URINE").ToString + "</td>"
                    strInfert = strInfert + "                               <td style='width: 10%; text-align: right;'>"
                    strInfert = strInfert + "                                   USG"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>" + dtOPDetails.Rows(dtOP)("IFC_USG").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   Semen Analysis"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>" + dtOPDetails.Rows(dtOP)("IFC_SEMEN").ToString + "</td>"
                    strInfert = strInfert + "                               <td style='width: 10%; text-align: right;'>"
                    strInfert = strInfert + "                                   HSG"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>" + dtOPDetails.Rows(dtOP)("IFC_HSG").ToString + "</td>"
                    ' The two empty cells pad the second row to six cells, keeping its columns
                    ' aligned with the Blood/Urine/USG row above.
                    strInfert = strInfert + "                               <td style='width: 10%;'>"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                       </table>"

                    strInfert = strInfert + "                       <table style='width: 100%;'>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   Diagnsosis"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_DISGNOSIS").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Nutritional Status"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   <table style='width: 100%;' class='CommonTable' cellspacing='0' cellpadding='5'>"
                    strInfert = strInfert + "                                       <tr>"
                    ' Nutritional status cells are added only for flags equal to "Y", and ToString
                    ' makes DBNull compare as empty.
                    If dtOPDetails.Rows(dtOP)("IFC_WELLBUILT").ToString = "Y" Then
                        strInfert = strInfert + "                                           <td style='width: 15%;'> Well Built</td>"
                    End If
                    If dtOPDetails.Rows(dtOP)("IFC_UNDERWEIGHT").ToString = "Y" Then
                        strInfert = strInfert + "                                           <td style='width: 15%;'> Under Weight</td>"
                    End If
                    If dtOPDetails.Rows(dtOP)("IFC_OVERWEIGHT").ToString = "Y" Then
                        strInfert = strInfert + "                                           <td style='width: 15%;'> Over Weight</td>"
                    End If
                    If dtOPDetails.Rows(dtOP)("IFC_OBESE").ToString = "Y" Then
                        strInfert = strInfert + "                                           <td style='width: 15%;'> Obese</td>"
                    End If
                    If dtOPDetails.Rows(dtOP)("IFC_MORBIDOBESE").ToString = "Y" Then
                        strInfert = strInfert + "                                           <td style='width: 15%;'> Morbid Obese</td>"
                    End If
                    strInfert = strInfert + "                                       </tr>"
                    strInfert = strInfert + "                                   </table>"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                           </tr>"

                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Therapeutic Diet"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   <table style='width: 100%;' class='CommonTable' cellspacing='0' cellpadding='5'>"
                    strInfert = strInfert + "                                       <tr>"
                    ' Infertility diet cells follow the same rule as the status cells, in this
                    ' fixed order.
                    If dtOPDetails.Rows(dtOP)("IFC_DIABETICDIET").ToString = "Y" Then
                        strInfert = strInfert + "                                           <td style='width: 15%;'> Diabetic Diet</td>"
                    End If
                    If dtOPDetails.Rows(dtOP)("IFC_PCODIET").ToString = "Y" Then
                        strInfert = strInfert + "                                           <td style='width: 15%;'> PCOS Diet</td>"
                    End If
                    If dtOPDetails.Rows(dtOP)("IFC_IRONRICH").ToString = "Y" Then
                        strInfert = strInfert + "                                           <td style='width: 15%;'> Iron Rich Diet</td>"
                    End If
                    If dtOPDetails.Rows(dtOP)("IFC_LOWSODIUM").ToString = "Y" Then
                        strInfert = strInfert + "                                           <td style='width: 15%;'> Low Sodium Diet</td>"
                    End If
                    If dtOPDetails.Rows(dtOP)("IFC_LOWCHOLESTROL").ToString = "Y" Then
                        strInfert = strInfert + "                                           <td style='width: 15%;'> Low Cholestrol</td>"
                    End If
                    If dtOPDetails.Rows(dtOP)("IFC_HIGHPROTEIN").ToString = "Y" Then
                        strInfert = strInfert + "                                           <td style='width: 15%;'>High Protein Diet</td>"
                    End If
                    strInfert = strInfert + "                                       </tr>"
                    strInfert = strInfert + "                                   </table>"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                           </tr>"

                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td style='width: 20%;'>"
                    strInfert = strInfert + "                                   Advice"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_ADVICE").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                           <tr>"
                    strInfert = strInfert + "                               <td>"
                    strInfert = strInfert + "                                   Follow up"
                    strInfert = strInfert + "                               </td>"
                    strInfert = strInfert + "                               <td>" + dtOPDetails.Rows(dtOP)("IFC_FOLLOWUP").ToString + "</td>"
                    strInfert = strInfert + "                           </tr>"
                    strInfert = strInfert + "                       </table>"
                    ' This closes the per-record container div opened at the start of the loop
                    ' body, so each record is a self-contained block.
                    strInfert = strInfert + "                   </div>"
                Next

            End If

            ' The accumulated infertility markup, or empty text, replaces the placeholder in the
            ' template.
            stDetails = stDetails.Replace("[Infertility]", strInfert)



            ' This is the only point where the built text reaches the page. Everything before it
            ' only prepares stDetails.
            PrintAreaDiv.InnerHtml = stDetails

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL. The exception is not rethrown, so the page still renders, without the summary
            ' content.
            Gen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
