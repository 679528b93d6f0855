Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS
Imports Cylaza.Mediware.CAS.Domain
Imports System.Text
Imports System.Web.Services
Imports System.Data
Imports System.Web
Imports SautinSoft.RtfToHtml
Imports Cylaza.Mediware.PdfGenerator
Imports System.Security.Cryptography

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' This is used for AntenatalNotes
    ''' </summary>
    Private Sub LoadAntenatalNotes()
        ' Builds the antenatal print preview. It reads an HTML template, passes it to the hospital
        ' and patient header helpers and fills [Heading]. It then builds one outer table whose
        ' rows hold the previous pregnancies, the antenatal courses and the notes of one episode.
        ' Finally it puts the template, with [Details] replaced, into PrintAreaDiv. Each section
        ' is written only when its data exists. Any exception is logged, and this method then
        ' leaves the print area unset.
        Dim antenatalBLL As New AntenatalBLL
        ' dtPregEpisode holds the previous pregnancy rows first and the course rows after that. dt
        ' keeps the notes rows, which are used twice: for the key passed to the course query and
        ' for the notes section at the end.
        Dim dtPregEpisode As New DataTable, dt As DataTable
        ' textreader reads the template file. strMessage holds the template text, which the
        ' Replace calls edit and which finally becomes the page HTML.
        Dim textreader As StreamReader, strMessage As String = "", strReadContents As String = "", strreportDate As String = ""

        ' All section markup is collected here and put into the template once, at the end. A
        ' failure part way through therefore never reaches the page as a half-built table.
        Dim sb = New StringBuilder
        ' genFunc serves the hospital header, the day-first formatting of the history dates and
        ' the error log in the Catch block.
        Dim genFunc As New GenFunction
        dt = New DataTable
        sb.Append("")
        ' Stays 0 when the notes query returns no row or the start key is null. That 0 is then
        ' passed as the key to the course query.
        Dim opnKey As Integer
        ' Reused by several sections as an "anything to show" flag. It is reset to False, set to
        ' True by any populated field, then tested to decide whether the section header is
        ' written.
        Dim blnflagforantenatalnotes As Boolean
        Try
            ' This is the first step in the Try, so the title shows even if reading the template
            ' or a later query fails.
            spTitle.InnerText = "Antenatal Notes"
            '-----Added <17 May 2012>-----
            Dim FILE_DIR As String = Server.MapPath("~") + "\html\"
            ' The template is read from the html folder under the application root.
            ' Server.MapPath("~") gives the physical root, so a site rooted at C:\app reads
            ' C:\app\html\Antenatal.html. A missing file makes OpenText throw, and control goes
            ' straight to the Catch.
            Dim objFile As New FileInfo(FILE_DIR & "Antenatal.html")
            ' FileInfo.OpenText opens the file as UTF-8 text. The reader is closed as soon as the
            ' whole content has been read into memory.
            textreader = objFile.OpenText()
            ' HtmlDecode turns entity-encoded markup in the template, such as &lt;td&gt;, back
            ' into literal tags. This way the div receives real HTML rather than escaped text.
            strMessage = Server.HtmlDecode(textreader.ReadToEnd())
            textreader.Close()
            ' The template text goes to the shared hospital header helper and to PatientDetails
            ' before the heading is set. In this method the local string itself is changed only by
            ' the [Heading] and [Details] replacements.
            genFunc.HospitalInformation(strMessage)
            PatientDetails(strMessage)
            ' String.Replace fills every occurrence of [Heading] in the template with the fixed
            ' title.
            strMessage = strMessage.Replace("[Heading]", "Antenatal Summary")
            '-------------End----------------
            dtPregEpisode = antenatalBLL.LoadPrevPregnancyDetails(0, Request("PT_NO").ToString)

            ' Each section below adds its rows to this outer table: a heading row, then a row
            ' holding a nested table. The table is closed on every path, so when no section has
            ' data the result is an empty table.
            sb.AppendLine("<table class='W100 LGShadow LGBorder' style='width:100%;'>")

            ' Previous pregnancies are listed only when the query returned at least one row. A
            ' Nothing result is handled the same way as an empty table.
            If dtPregEpisode IsNot Nothing AndAlso dtPregEpisode.Rows.Count > 0 Then
                sb.AppendLine("<tr>")
                ' Section heading row. The heading is a single cell in the outer table's one
                ' column, shifted right by its margin.
                sb.AppendLine("<td ><div  style='color:rgb(70, 2, 30); font-size: larger;font-weight: bold;margin-left:30%;'>Previous Pregnancies</div></td>")

                sb.AppendLine("</tr>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td>")
                ' Nested table for the pregnancy list. Its header row has ten columns, matching
                ' the ten cells written for each data row below.
                sb.AppendLine("<table class='TableData LGBorder' style='width:100%;'>")
                sb.AppendLine("<tr>")
                ' Header cells are plain td elements styled larger, not th elements. Any new
                ' column needs both a header cell here and a data cell in the loop.
                sb.AppendLine("<td style='color: rgb(2, 25, 7); font-size: larger;'>Sl.No</td>")
                sb.AppendLine("<td style='color: rgb(2, 25, 7); font-size: larger;'> Year</td>")
                sb.AppendLine("<td style='color: rgb(2, 25, 7); font-size: larger;'> Gender</td>")
                sb.AppendLine("<td style='color: rgb(2, 25, 7); font-size: larger;'> Gest.age(weeks)</td>")
                sb.AppendLine("<td style='color: rgb(2, 25, 7); font-size: larger;'> Birth wt.(kg)</td>")
                sb.AppendLine("<td style='color: rgb(2, 25, 7); font-size: larger;'> Type of delivery</td>")
                sb.AppendLine("<td style='color: rgb(2, 25, 7); font-size: larger;'> Place of birth</td>")
                sb.AppendLine("<td style='color: rgb(2, 25, 7); font-size: larger;'> Duration</td>")
                sb.AppendLine("<td style='color: rgb(2, 25, 7); font-size: larger;'> Current status</td>")
                sb.AppendLine("<td style='color: rgb(2, 25, 7); font-size: larger;'> Comments</td>")

                Dim color As Integer = RGB(69, 117, 81)

                sb.AppendLine("</tr>")
                ' The serial number is generated here. It starts at 1 and rises by one per row in
                ' the order the rows come back. The courses table instead prints AC_SLNO from the
                ' data.
                Dim slNo As Integer = 1
                ' One table row per previous pregnancy. The cell order must stay aligned with the
                ' header row above, because cells are positional.
                For Each dr As DataRow In dtPregEpisode.Rows
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td class='TableData'>" & slNo & "</td>")

                    ' Year, gestational age, birth weight, delivery type, place, duration and
                    ' status are written as the fields convert to text, with no mapping.
                    sb.AppendLine("<td class='TableData'>" & dr("PP_YEAR") & "</td>")
                    ' Gender codes are mapped to words. "F" gives Female and "M" gives Male. Any
                    ' other non-null value is shown HTML-encoded as stored. A null writes an empty
                    ' cell so the row keeps its ten columns.
                    If Not IsDBNull(dr("PP_GENDER")) Then
                        If dr("PP_GENDER") = "F" Then
                            sb.AppendLine("<td class='TableData'>Female</td>")
                        ElseIf dr("PP_GENDER") = "M" Then
                            sb.AppendLine("<td class='TableData'>Male</td>")
                        Else
                            sb.AppendLine("<td class='TableData'>" & HttpUtility.HtmlEncode(dr("PP_GENDER").ToString()) & "</td>")
                        End If
                    Else
                        sb.AppendLine("<td class='TableData'></td>")
                    End If

                    sb.AppendLine("<td class='TableData'>" & dr("PP_GESTAGE") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("PP_BIRTHWT") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("PP_DELTYPE") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("PP_BIRTHPLACE") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("PP_DURATION") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("PPC_CURRSTATUS") & "</td>")
                    ' The comments cell is HTML-encoded and styled to wrap and keep line breaks
                    ' (pre-wrap, break-all). Long free text therefore breaks inside the column
                    ' instead of widening the table.
                    sb.AppendLine("<td class='TableData' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>" & HttpUtility.HtmlEncode(dr("PP_COMMENTS").ToString()) & "</td>")
                    sb.AppendLine("</tr>")
                    ' Advances the printed serial number. The third row returned prints as 3,
                    ' whatever its key in the data.
                    slNo = slNo + 1
                Next
                ' Closes the nested pregnancy table, the cell holding it and the section row of
                ' the outer table, in that order.
                sb.AppendLine("</table>")
                sb.AppendLine("</td>")
                sb.AppendLine("</tr>")

            End If
            ' Empties the previous pregnancy rows before the variable is reassigned with the
            ' course rows.
            dtPregEpisode.Clear()
            ' Loads the antenatal notes for the visit key given in the OPN_KEY request value, with
            ' the other arguments left blank or Nothing. The result stays in dt and is read again
            ' for the notes section further down.
            dt = antenatalBLL.LoadAntenatalNotes(Request("OPN_KEY"), "", "", Nothing, Nothing, "")
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' The course query gets the first notes row's ANN_STARTOPNKEY rather than OPN_KEY.
                ' IIf evaluates both branches, and reading a null column returns DBNull, so the
                ' true branch does not fail on a null. For example, ANN_STARTOPNKEY 1520 gives
                ' opnKey 1520, and a null gives 0.
                opnKey = IIf(Not IsDBNull(dt.Rows(0)("ANN_STARTOPNKEY")), dt.Rows(0)("ANN_STARTOPNKEY"), 0)
            End If


            ' Must run after the notes query, because it uses the opnKey read from it. With no
            ' notes row, the course query receives 0 together with the patient number.
            dtPregEpisode = antenatalBLL.LoadPrevCourseDetails(opnKey, Request("PT_NO").ToString)
            ' The courses section is written only when the course query returns rows; otherwise no
            ' heading or table appears for it.
            If dtPregEpisode IsNot Nothing AndAlso dtPregEpisode.Rows.Count > 0 Then
                sb.AppendLine("<tr>")
                ' Same heading style as the pregnancy section, with a small top margin to separate
                ' it from the table above.
                sb.AppendLine("<td> <div  style='color:rgb(70, 2, 30); font-size: larger;font-weight: bold;margin-left:30%;margin-top:1%;'>Antenatal Courses</div></td>")
                sb.AppendLine("</tr>")

                sb.AppendLine("<tr>")
                sb.AppendLine("<td>")
                ' Nested course table. Its header has seventeen columns, matched by the seventeen
                ' cells written for each course row.
                sb.AppendLine("<table class='TableData LGBorder' style='width:100%;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'>Sl.No</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'>Date</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'> Gest.age(U)</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'> Gest.age(D)</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'> Fundal Ht(cm)</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'> BP</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'> Urine Sug/Pro</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'> Hb(gm%)</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'> Presentation</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'> FHS</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'> Liquor status</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'> Odema.ft</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'> Return visit</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'> Signature</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'> High Risk</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7); font-size: larger;'> Weight(Kg)</td>")
                sb.AppendLine("<td style='color:  rgb(2, 25, 7);font-size: larger;'> Comments</td>")
                sb.AppendLine("</tr>")


                ' One row per course, in the order the query returns them. The cell order here
                ' must stay aligned with the header row above, because cells are positional.
                For Each dr As DataRow In dtPregEpisode.Rows
                    sb.AppendLine("<tr>")
                    ' The serial number comes from the stored AC_SLNO, so any gaps or repeats in
                    ' the data show as they are.
                    sb.AppendLine("<td class='TableData'>" & dr("AC_SLNO") & "</td>")
                    ' The date is written as the field converts to text, without the fixed
                    ' day/month/year format used for the history dates.
                    sb.AppendLine("<td class='TableData'>" & dr("AC_DATE") & "</td>")
                    ' The two gestational age columns (U and D) and the signature are centred; the
                    ' other course cells use the default alignment.
                    sb.AppendLine("<td class='TableData' style='text-align:center;'>" & dr("AC_GESTAGEU") & "</td>")
                    sb.AppendLine("<td class='TableData' style='text-align:center;'>" & dr("AC_GESTAGE") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("AC_FUNDALHT") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("AC_BP") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("AC_URINESUG") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("AC_HB") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("AC_PRESENTN") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("AC_FH") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("ACC_LIQUORSTATE") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("AC_ODEMAFT") & "</td>")
                    ' The return visit column reads AND_RETVISIT, whose prefix differs from the
                    ' AC_ course fields around it.
                    sb.AppendLine("<td class='TableData'>" & dr("AND_RETVISIT") & "</td>")
                    sb.AppendLine("<td class='TableData' style='text-align:center;'>" & dr("AC_SIGN") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("AC_HRISK") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & dr("AC_WEIGHT") & "</td>")
                    ' Course comments get the same wrapping style as the previous pregnancy
                    ' comments, so long text stays inside the last column.
                    sb.AppendLine("<td class='TableData' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>" & dr("AC_COMM") & "</td>")

                    sb.AppendLine("</tr>")

                Next
                ' Closes the course table, its cell and the section row, matching the three
                ' opening tags above.
                sb.AppendLine("</table>")
                sb.AppendLine("</td>")
                sb.AppendLine("</tr>")
            End If
            ' Empties the course rows. The notes section below reads only dt.
            dtPregEpisode.Clear()


            ' The notes section needs a notes row with a non-null LMP. Without LMP, the whole
            ' section is skipped, including the physical exam, ultrasound, assessment and
            ' discussion topics. The parentheses and AndAlso stop Rows(0) from being read when dt
            ' is Nothing or empty.
            If (dt IsNot Nothing AndAlso dt.Rows.Count > 0) AndAlso (Not IsDBNull(dt.Rows(0)("LMP"))) Then
                sb.AppendLine("<tr>")
                sb.AppendLine("<td> <div  style='color:rgb(70, 2, 30); font-size: larger;font-weight: bold;margin-left:30%;margin-top:1%;'>Antenatal Notes</div></td>")
                sb.AppendLine("</tr>")
                ' Only the first notes row is printed. Any further rows returned are ignored.
                Dim dr = dt.Rows(0)
                sb.AppendLine("<tr>")
                sb.AppendLine("<td>")
                ' Nested four-column grid. Each line pairs a label cell with a value cell, twice
                ' per row, or has one label with a value spanning the other three columns.
                sb.AppendLine("<table  style='color:black;' class='W100 LGShadow LGBorder' id='tblAntenatal'>")
                sb.AppendLine("<tr>")
                ' Sub-heading rows inside the grid span all four columns and use a blue bold
                ' style, unlike the dark red headings of the outer sections.
                sb.AppendLine("<td colspan='4' style='color: rgb(36, 36, 240); font-size: larger;font-weight: bold;'>History</td>")
                sb.AppendLine("</tr>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td style='width:18%;'>LMP</td>")
                ' LMP needs no DBNull guard, because the section condition has already shown it is
                ' non-null. LMP and the three dates below are all formatted day first, then month,
                ' then four-digit year, each padded to two digits.
                sb.AppendLine("<td  style='width:14%;'>: " + genFunc.GetDateString(dr("LMP"), "dd/MM/yyyy") + "</td>")
                sb.AppendLine("<td  style='width:16%;'>EDD by date</td>")
                ' EDD, ultrasound date and revised EDD are optional. A null value prints only the
                ' ": " prefix, so the grid still keeps its four cells.
                sb.AppendLine("<td>: " + If(Not IsDBNull(dr("EDD")), genFunc.GetDateString(dr("EDD"), "dd/MM/yyyy"), "") + "</td>")
                sb.AppendLine("</tr>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td>US</td>")
                sb.AppendLine("<td>: " + If(Not IsDBNull(dr("US")), genFunc.GetDateString(dr("US"), "dd/MM/yyyy"), "") + "</td>")
                sb.AppendLine("<td>Revised EDD</td>")
                sb.AppendLine("<td>: " + If(Not IsDBNull(dr("EDD_REVISED")), genFunc.GetDateString(dr("EDD_REVISED"), "dd/MM/yyyy"), "") + "</td>")
                sb.AppendLine("</tr>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td>Menarche Year</td>")
                ' Menarche and marital year are printed on every notes page without a null check,
                ' unlike the optional history rows that follow.
                sb.AppendLine("<td>: " & dr("ANN_MENARCH") & "</td>")
                sb.AppendLine("<td>Marital Year</td>")
                sb.AppendLine("<td>: " & dr("ANN_MARITAL") & "</td>")
                sb.AppendLine("</tr>")
                ' Previous cycles gets its own row only when present, with the value spanning the
                ' three remaining columns.
                If Not IsDBNull(dr("LMP_CYCLE")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Previous cycles</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("LMP_CYCLE") & "</td>")
                    sb.AppendLine("</tr>")
                End If

                ' The row tags are always written, while each label/value pair inside is
                ' conditional. With both values null the row is empty; with one null it holds two
                ' cells instead of four. For example, GRAVIDA 3 with a null para gives a row
                ' holding only "Gravida : 3".
                sb.AppendLine("<tr>")
                If Not IsDBNull(dr("GRAVIDA")) Then
                    sb.AppendLine("<td>Gravida</td>")
                    sb.AppendLine("<td>: " & dr("GRAVIDA") & "</td>")
                End If
                If Not IsDBNull(dr("para")) Then
                    sb.AppendLine("<td>Para</td>")
                    sb.AppendLine("<td>: " & dr("para") & "</td>")
                End If
                sb.AppendLine("</tr>")
                sb.AppendLine("<tr>")
                ' Live births and abortions follow the same paired-row rule: each pair appears
                ' only when its own field is non-null.
                If Not IsDBNull(dr("TOT_LIVE_BIRTH")) Then
                    sb.AppendLine("<td>Total live births</td>")
                    sb.AppendLine("<td>: " & dr("TOT_LIVE_BIRTH") & "</td>")
                End If
                If Not IsDBNull(dr("TOT_ABORTION")) Then
                    sb.AppendLine("<td>Total abortions</td>")
                    sb.AppendLine("<td>: " & dr("TOT_ABORTION") & " </td>")
                End If
                sb.AppendLine("</tr>")
                sb.AppendLine("<tr>")
                If Not IsDBNull(dr("TOT_ECTOPIC")) Then
                    sb.AppendLine("<td>Total ectopic</td>")
                    sb.AppendLine("<td>: " & dr("TOT_ECTOPIC") & "</td>")
                End If
                If Not IsDBNull(dr("TOT_STILLBIRTH")) Then
                    sb.AppendLine("<td>Total stillbirths</td>")
                    sb.AppendLine("<td>: " & dr("TOT_STILLBIRTH") & " </td>")
                End If
                sb.AppendLine("</tr>")
                sb.AppendLine("<tr>")
                ' Here a zero hides the pair as well as a null. AndAlso makes sure the comparison
                ' with 0 runs only on a non-null value. For example, TOT_NEONATAL_DEATH 0 hides
                ' the pair and 1 shows it.
                If Not IsDBNull(dr("TOT_NEONATAL_DEATH")) AndAlso dr("TOT_NEONATAL_DEATH") <> 0 Then
                    sb.AppendLine("<td>Total neonatal deaths</td>")
                    sb.AppendLine("<td>: " & dr("TOT_NEONATAL_DEATH") & "</td>")
                End If
                If Not IsDBNull(dr("HEAVY_BIRTH_WEIGHT")) AndAlso dr("HEAVY_BIRTH_WEIGHT") <> 0 Then
                    sb.AppendLine("<td>Heaviest birth weight</td>")
                    ' Birth weights get "kg" appended directly after the value, so 3.2 prints as
                    ' ": 3.2kg".
                    sb.AppendLine("<td>: " & dr("HEAVY_BIRTH_WEIGHT") & "kg</td>")
                End If
                sb.AppendLine("</tr>")
                sb.AppendLine("<tr>")
                ' Total pregnancies and lowest birth weight use the same rule of null or zero
                ' means hidden, so a stored 0 never prints.
                If Not IsDBNull(dr("TOT_PREGNANCY")) AndAlso dr("TOT_PREGNANCY") <> 0 Then
                    sb.AppendLine("<td>Total pregnancies</td>")
                    sb.AppendLine("<td>: " & dr("TOT_PREGNANCY") & "</td>")
                End If
                If Not IsDBNull(dr("LOW_BIRTH_WEIGHT")) AndAlso dr("LOW_BIRTH_WEIGHT") <> 0 Then
                    sb.AppendLine("<td>Lowest birth weight</td>")
                    sb.AppendLine("<td>: " & dr("LOW_BIRTH_WEIGHT") & "kg</td>")
                End If
                sb.AppendLine("</tr>")
                ' Each optional history item from here down gets a whole row only when its field
                ' is non-null. The label takes the first cell and the value spans the other three.
                If Not IsDBNull(dr("ANC_AANEMIA")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Aanemia</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("ANC_AANEMIA") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("ANC_UTI")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>UTI</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("ANC_UTI") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("ANC_TORCHINFEC")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Torch Infections</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("ANC_TORCHINFEC") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("ANC_OTHERS")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Others</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("ANC_OTHERS") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("MICTURITION")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Micturition</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("MICTURITION") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                ' The bowels label is printed in lower case as written, unlike the capitalised
                ' labels around it.
                If Not IsDBNull(dr("bowels")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>bowels</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("bowels") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("FLOW")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Flow</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("FLOW") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("DYMENO")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Dymenorhoea</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("DYMENO") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("IMB")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Inter Menstrual Bleeding</td>")
                    ' Yes/No flags: "Y" prints Yes, and any other non-null value, including an
                    ' empty string, prints No. A null hides the row. PCB and PMB below follow the
                    ' same rule.
                    If dr("IMB") = "Y" Then
                        sb.AppendLine("<td colspan='3'>: Yes</td>")
                    Else
                        sb.AppendLine("<td colspan='3'>: No</td>")
                    End If
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("PCB")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Post Coital Bleeding</td>")
                    If dr("PCB") = "Y" Then
                        sb.AppendLine("<td colspan='3'>: Yes</td>")
                    Else
                        sb.AppendLine("<td colspan='3'>: No</td>")
                    End If
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("PMB")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Post Menopausal Bleeding</td>")
                    If dr("PMB") = "Y" Then
                        sb.AppendLine("<td colspan='3'>: Yes</td>")
                    Else
                        sb.AppendLine("<td colspan='3'>: No</td>")
                    End If
                    sb.AppendLine("</tr>")
                End If

                ' The flag is reset here, but the Physical Exam header is written without any
                ' check. It appears even when no examination item below is marked.
                blnflagforantenatalnotes = False
                sb.AppendLine("<tr>")
                sb.AppendLine("<td colspan='4' style='color: rgb(36, 36, 240); font-size: larger;font-weight: bold;'>Physical Exam</td>")
                sb.AppendLine("</tr>")
                ' The examination date is printed as the field converts to text, without the
                ' day-first formatting applied to the history dates.
                If Not IsDBNull(dr("AND_PHYEXAMDATE")) Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Physical Examination Date</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("AND_PHYEXAMDATE") & "</td>")
                    sb.AppendLine("</tr>")
                End If

                ' Each examination item shows only when its marker column is "Y". The printed
                ' value is the matching _REM remark column, not the marker. A marker that is "N"
                ' or null hides the row even if a remark is stored.
                If Not IsDBNull(dr("PE_HEAD")) AndAlso dr("PE_HEAD") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>head/Neck/Thyroid</td>")
                    ' The spacing around the colon differs slightly between items; it changes only
                    ' the printed text, not which rows appear.
                    sb.AppendLine("<td colspan='3'>:" & dr("PE_HEAD_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("PE_ENT")) AndAlso dr("PE_ENT") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>ENT</td>")
                    sb.AppendLine("<td colspan='3'> :" & dr("PE_ENT_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("PE_TEETH")) AndAlso dr("PE_TEETH") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Teeth</td>")
                    sb.AppendLine("<td colspan='3'>:" & dr("PE_TEETH_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("PE_BREAST")) AndAlso dr("PE_BREAST") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Breast/Nipple</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("PE_BREAST_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("PE_RESP")) AndAlso dr("PE_RESP") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Respiratory System</td>")
                    sb.AppendLine("<td colspan='3'>:" & dr("PE_RESP_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("PE_ABDOMEN")) AndAlso dr("PE_ABDOMEN") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Abdomen</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("PE_ABDOMEN_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                ' The CVS row is driven by the PE_CYTOLOGY marker and PE_CYTOLOGY_REM remark
                ' columns. Label and columns must be edited together.
                If Not IsDBNull(dr("PE_CYTOLOGY")) AndAlso dr("PE_CYTOLOGY") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>CVS</td>")
                    sb.AppendLine("<td colspan='3'> :" & dr("PE_CYTOLOGY_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("PE_NEURO")) AndAlso dr("PE_NEURO") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Neurology</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("PE_NEURO_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("PE_HEART")) AndAlso dr("PE_HEART") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Heart/Vascular</td>")
                    sb.AppendLine("<td colspan='3'> :" & dr("PE_HEART_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If

                ' The Pelvic Examination header is also written without any check, and its row
                ' carries the clsNewFormat class. Its items follow the same rule: marker "Y" shows
                ' the remark.
                sb.AppendLine("<tr class='clsNewFormat'>")
                sb.AppendLine("<td colspan='4' style='color: rgb(36, 36, 240); font-size: larger;font-weight: bold;'>Pelvic Examination</td>")
                sb.AppendLine("</tr>")
                ' The Vulva row is driven by the PE_PELVIS marker and PE_PELVIS_REM remark
                ' columns.
                If Not IsDBNull(dr("PE_PELVIS")) AndAlso dr("PE_PELVIS") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Vulva</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("PE_PELVIS_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("PE_VAGINA")) AndAlso dr("PE_VAGINA") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Vagina</td>")
                    sb.AppendLine("<td colspan='3'> :" & dr("PE_VAGINA_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("PE_FORNICES")) AndAlso dr("PE_FORNICES") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Fornices</td>")
                    sb.AppendLine("<td colspan='3'>: " & dr("PE_FORNICES_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("PE_UTERUS")) AndAlso dr("PE_UTERUS") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Uterus</td>")
                    sb.AppendLine("<td colspan='3'> :" & dr("PE_UTERUS_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("PE_CERVIX")) AndAlso dr("PE_CERVIX") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Cervix</td>")
                    sb.AppendLine("<td colspan='3'>:" & dr("PE_CERVIX_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr("PE_ADNEXA")) AndAlso dr("PE_ADNEXA") = "Y" Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>Adnexa</td>")
                    sb.AppendLine("<td colspan='3'>:" & dr("PE_ADNEXA_REM") & "</td>")
                    sb.AppendLine("</tr>")
                End If

                ' Ultrasound block: the flag becomes True if any of the 23 ultrasound fields
                ' checked below is non-null. The header is written only when at least one row will
                ' follow it.
                blnflagforantenatalnotes = False
                If Not IsDBNull(dr("US_DATE")) Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("US_GESTAGE")) Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("US_AMNOFLUID")) Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("US_PRESENTATION")) Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("ANC_MATURITY")) Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("US_PLASANTA")) Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("US_BPD")) Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("US_FL")) Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("US_AC")) Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("US_EFW")) Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("US_CRL")) Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("US_PL")) Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("US_GS")) Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("US_YS")) Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("US_NT")) Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("US_HC")) Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("US_AFI")) Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("US_FH")) Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("ANC_DOPPLER")) Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("ANC_RATIO")) Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("ANC_ECTOPIC")) Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("US_COMMENTS")) Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("US_GENDER")) Then
                    blnflagforantenatalnotes = True
                End If
                ' The checks above list the same 23 fields as the rows below. A field added to the
                ' rows must also be added to the checks, or a note holding only that field would
                ' print nothing, header included.
                If blnflagforantenatalnotes Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td colspan='4' style='color: rgb(36, 36, 240); font-size: larger;font-weight: bold;'>Ultra Sound</td>")
                    sb.AppendLine("</tr>")
                    ' The ultrasound date, like the other date-like fields outside the history, is
                    ' printed as the field converts to text.
                    If Not IsDBNull(dr("US_DATE")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Ultra Sound Date</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_DATE") & "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    If Not IsDBNull(dr("US_GESTAGE")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Gest age</td>")
                        ' The gestational age row joins three fields with spaces, but only
                        ' US_GESTAGE is checked for null. For example, US_GESTAGE 20,
                        ' US_AGEDURATION "Weeks" and US_GESTAGEDAYS 3 print ": 20 Weeks 3 Days".
                        sb.AppendLine("<td colspan='3'>: " & dr("US_GESTAGE") & " " & dr("US_AGEDURATION") & " " & dr("US_GESTAGEDAYS") & " Days</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_AMNOFLUID")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Amnotic fluid</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_AMNOFLUID") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_PRESENTATION")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Presentations</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_PRESENTATION") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    ' Maturity comes from ANC_MATURITY, although it sits among the US_ fields; the
                    ' same holds for Doppler, ratios and ectopic further down.
                    If Not IsDBNull(dr("ANC_MATURITY")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Maturity</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("ANC_MATURITY") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_PLASANTA")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Placenta</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_PLASANTA") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_BPD")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>BPD</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_BPD") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_FL")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>FL</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_FL") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_AC")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>AC</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_AC") & "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    If Not IsDBNull(dr("US_EFW")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>EFW</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_EFW") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_CRL")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>CRL</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_CRL") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_PL")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>PL</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_PL") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_GS")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>GS</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_GS") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_YS")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>YS</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_YS") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_NT")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>NT</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_NT") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_HC")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>HC</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_HC") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_AFI")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>AFI</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_AFI") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_FH")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>FH</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_FH") & "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    ' Doppler, ratios and ectopic are included in the flag checks above, so any
                    ' one of them alone is enough to make the ultrasound header appear.
                    If Not IsDBNull(dr("ANC_DOPPLER")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Doppler</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("ANC_DOPPLER") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("ANC_RATIO")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Ratio's</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("ANC_RATIO") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("ANC_ECTOPIC")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Ectopic</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("ANC_ECTOPIC") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("US_COMMENTS")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Comments</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_COMMENTS") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    ' Gender from the ultrasound is printed as stored. No F/M mapping is applied
                    ' here, unlike the previous pregnancy table.
                    If Not IsDBNull(dr("US_GENDER")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Gender Description</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("US_GENDER") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                End If

                ' The delivery assessment block uses the same pattern. The header is written only
                ' when at least one of its four fields is non-null.
                blnflagforantenatalnotes = False
                If Not IsDBNull(dr("DA_ASSESS")) Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("AND_PELVICASESDATE")) Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("DA_ANTENOTES")) Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("DA_GENETIC")) Then
                    blnflagforantenatalnotes = True
                End If
                If blnflagforantenatalnotes Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td colspan='4' style='color: rgb(36, 36, 240); font-size: larger;font-weight: bold;'>36 Weeks Delivery Assessment</td>")
                    sb.AppendLine("</tr>")
                    If Not IsDBNull(dr("DA_ASSESS")) Then
                        Dim strAsses As String = ""
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>36-37 weeks delivery assessment</td>")
                        ' Assessment codes map S to Expect SVD, T to Trial of labour and E to
                        ' Elective-CS. Every other non-null value, including an empty string,
                        ' falls through to Repeat-CS.
                        If dr("DA_ASSESS") = "S" Then
                            strAsses = "Expect SVD"
                        ElseIf dr("DA_ASSESS") = "T" Then
                            strAsses = "Trial of labour"
                        ElseIf dr("DA_ASSESS") = "E" Then
                            strAsses = "Elective-CS"
                        Else
                            strAsses = "Repeat-CS"
                        End If
                        ' The mapped text is joined with + rather than &, which works here because
                        ' strAsses is always a String set in one of the four branches.
                        sb.AppendLine("<td colspan='3'>: " + strAsses + "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    ' The pelvic assessment date, antenatal notes and genetic counselling rows
                    ' each appear only when their own field is non-null, even when the header is
                    ' shown.
                    If Not IsDBNull(dr("AND_PELVICASESDATE")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Pelvic assesssment date</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("AND_PELVICASESDATE") & "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    If Not IsDBNull(dr("DA_ANTENOTES")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Antenatal Notes</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DA_ANTENOTES") & "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    If Not IsDBNull(dr("DA_GENETIC")) Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Genetic Counselling</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DA_GENETIC") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                End If

                ' Discussion topics: the flag turns True when any topic marker is "Y".
                ' Circumcision is the exception and counts when its remark text is non-empty. The
                ' header is written only when the flag is True.
                blnflagforantenatalnotes = False
                ' Each marker check pairs IsDBNull with AndAlso, so the comparison with "Y" is
                ' made only on non-null values.
                If Not IsDBNull(dr("DT_SMOKE")) AndAlso dr("DT_SMOKE") = "Y" Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("DT_ALCOHOL")) AndAlso dr("DT_ALCOHOL") = "Y" Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("DT_DRUG")) AndAlso dr("DT_DRUG") = "Y" Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("DT_WORKPLAN")) AndAlso dr("DT_WORKPLAN") = "Y" Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("DT_EXERCISE")) AndAlso dr("DT_EXERCISE") = "Y" Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("DT_COITUS")) AndAlso dr("DT_COITUS") = "Y" Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("DT_REST")) AndAlso dr("DT_REST") = "Y" Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("DT_TRAVEL")) AndAlso dr("DT_TRAVEL") = "Y" Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("DT_PREMATURE")) AndAlso dr("DT_PREMATURE") = "Y" Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("DT_PREGNANCY")) AndAlso dr("DT_PREGNANCY") = "Y" Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("DT_PRENATAL")) AndAlso dr("DT_PRENATAL") = "Y" Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("DT_DENTAL")) AndAlso dr("DT_DENTAL") = "Y" Then
                    blnflagforantenatalnotes = True
                End If

                If Not IsDBNull(dr("ANC_RSKJVD")) AndAlso dr("ANC_RSKJVD") = "Y" Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("DT_BREASTFEED")) AndAlso dr("DT_BREASTFEED") = "Y" Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("DT_NUTRITION")) AndAlso dr("DT_NUTRITION") = "Y" Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("DT_DIET")) AndAlso dr("DT_DIET") = "Y" Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("DT_BREASTCARE")) AndAlso dr("DT_BREASTCARE") = "Y" Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("DT_FMCOUNTS")) AndAlso dr("DT_FMCOUNTS") = "Y" Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("DT_PAINRELIEF")) AndAlso dr("DT_PAINRELIEF") = "Y" Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("DT_DELIVERYTYPE")) AndAlso dr("DT_DELIVERYTYPE") = "Y" Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("DT_LABOURSUPP")) AndAlso dr("DT_LABOURSUPP") = "Y" Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("DT_EARLYDISCHARGE")) AndAlso dr("DT_EARLYDISCHARGE") = "Y" Then
                    blnflagforantenatalnotes = True
                End If
                ' Circumcision has no marker column in these checks. Its remark is itself the
                ' test, so an empty string hides it just as a null does.
                If Not IsDBNull(dr("DT_CIRCUMREM")) AndAlso dr("DT_CIRCUMREM").ToString() <> "" Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("DT_ROOM")) AndAlso dr("DT_ROOM") = "Y" Then
                    blnflagforantenatalnotes = True
                End If
                If Not IsDBNull(dr("ANC_DTOTHER")) AndAlso dr("ANC_DTOTHER") = "Y" Then
                    blnflagforantenatalnotes = True
                End If


                ' The display checks repeat the flag checks one for one. Each shown topic prints
                ' its _REM remark, so a marked topic with an empty remark shows only the colon.
                If blnflagforantenatalnotes Then
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td colspan='4' style='color: rgb(36, 36, 240); font-size: larger;font-weight: bold;'>Discussion Topics</td>")
                    sb.AppendLine("</tr>")
                    If Not IsDBNull(dr("DT_SMOKE")) AndAlso dr("DT_SMOKE") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Smoking</td>")
                        ' Topic rows follow the label-plus-three-column layout used throughout the
                        ' notes grid.
                        sb.AppendLine("<td colspan='3'>: " & dr("DT_SMOKEREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    If Not IsDBNull(dr("DT_ALCOHOL")) AndAlso dr("DT_ALCOHOL") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Alcohol</td>")
                        sb.AppendLine("<td colspan='3'>:" & dr("DT_ALCOHOLREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    If Not IsDBNull(dr("DT_DRUG")) AndAlso dr("DT_DRUG") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Drug use</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DT_DRUGREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    If Not IsDBNull(dr("DT_WORKPLAN")) AndAlso dr("DT_WORKPLAN") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Work plan</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DT_WORKPLANREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    If Not IsDBNull(dr("DT_EXERCISE")) AndAlso dr("DT_EXERCISE") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Exercise</td>")
                        sb.AppendLine("<td colspan='3'> :" & dr("DT_EXERCISEREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    If Not IsDBNull(dr("DT_COITUS")) AndAlso dr("DT_COITUS") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Coitus</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DT_COITUSREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("DT_REST")) AndAlso dr("DT_REST") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Rest</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DT_RESTREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("DT_TRAVEL")) AndAlso dr("DT_TRAVEL") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Travel</td>")
                        sb.AppendLine("<td colspan='3'> :" & dr("DT_TRAVELREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    If Not IsDBNull(dr("DT_PREMATURE")) AndAlso dr("DT_PREMATURE") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Premature labour</td>")
                        sb.AppendLine("<td colspan='3'> :" & dr("DT_PREMATUREREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("DT_PREGNANCY")) AndAlso dr("DT_PREGNANCY") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Pregnancy Complications</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DT_PREGNANCYREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    If Not IsDBNull(dr("DT_PRENATAL")) AndAlso dr("DT_PRENATAL") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Prenatal classes</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DT_PRENATALREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    If Not IsDBNull(dr("DT_DENTAL")) AndAlso dr("DT_DENTAL") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Dental care</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DT_DENTALREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If

                    ' The IVD row is driven by the ANC_RSKJVD marker and the ANC_RSKJVDREM remark.
                    If Not IsDBNull(dr("ANC_RSKJVD")) AndAlso dr("ANC_RSKJVD") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Risk of IVD</td>")
                        sb.AppendLine("<td colspan='3'> :" & dr("ANC_RSKJVDREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("DT_BREASTFEED")) AndAlso dr("DT_BREASTFEED") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Breast feeding</td>")
                        sb.AppendLine("<td colspan='3'>:" & dr("DT_BREASTFEEDREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("DT_NUTRITION")) AndAlso dr("DT_NUTRITION") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Nutrition</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DT_NUTRITIONREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("DT_DIET")) AndAlso dr("DT_DIET") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Diet</td>")
                        sb.AppendLine("<td colspan='3'> :" & dr("DT_DIETREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("DT_BREASTCARE")) AndAlso dr("DT_BREASTCARE") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Breast care</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DT_BREASTCAREREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("DT_FMCOUNTS")) AndAlso dr("DT_FMCOUNTS") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>FM Counts</td>")
                        sb.AppendLine("<td colspan='3'> :" & dr("DT_FMCOUNTSREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("DT_PAINRELIEF")) AndAlso dr("DT_PAINRELIEF") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Pain relief</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DT_PAINRELIEFREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("DT_DELIVERYTYPE")) AndAlso dr("DT_DELIVERYTYPE") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Delivery type</td>")
                        sb.AppendLine("<td colspan='3'> :" & dr("DT_DELIVERYTYPEREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("DT_LABOURSUPP")) AndAlso dr("DT_LABOURSUPP") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Labour support</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DT_LABOURSUPPREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("DT_EARLYDISCHARGE")) AndAlso dr("DT_EARLYDISCHARGE") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Early discharge</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DT_EARLYDISCHARGEREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    ' The same non-empty remark test as the flag check above, so the circumcision
                    ' row appears exactly when it made the header appear.
                    If Not IsDBNull(dr("DT_CIRCUMREM")) AndAlso dr("DT_CIRCUMREM").ToString() <> "" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Circumcision</td>")
                        sb.AppendLine("<td colspan='3'>:" & dr("DT_CIRCUMREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr("DT_ROOM")) AndAlso dr("DT_ROOM") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Room -in</td>")
                        sb.AppendLine("<td colspan='3'>: " & dr("DT_ROOMREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    ' The Others topic is driven by the ANC_DTOTHER marker but prints the
                    ' ANC_DTOTHERSREM remark; both names must be kept as they are.
                    If Not IsDBNull(dr("ANC_DTOTHER")) AndAlso dr("ANC_DTOTHER") = "Y" Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>Others</td>")
                        sb.AppendLine("<td colspan='3'>:" & dr("ANC_DTOTHERSREM") & "</td>")
                        sb.AppendLine("</tr>")
                    End If
                End If
                ' Closes the notes grid, its cell and the section row. These closing tags sit
                ' inside the LMP condition so they pair with the opening tags written there.
                sb.AppendLine("</table>")
                sb.AppendLine("</td>")
                sb.AppendLine("</tr>")

            End If
            ' Closes the outer table on every path through the Try, whether or not any section was
            ' written.
            sb.AppendLine("</table>")
            ' The complete section markup replaces the [Details] placeholder. If the template had
            ' no such placeholder, the sections would not appear in the output.
            strMessage = strMessage.Replace("[Details]", sb.ToString)
            ' The print area receives the finished HTML only here, as the last step, after every
            ' query and replacement has succeeded.
            PrintAreaDiv.InnerHtml = strMessage
        Catch ex As Exception
            ' Any failure above is logged with the method name, message, raw request URL and the
            ' exception itself. Such failures include a missing template, a missing PT_NO value, a
            ' query error or an absent column. The method then returns without setting the print
            ' area.
            genFunc.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex)
        End Try
    End Sub

End Class
