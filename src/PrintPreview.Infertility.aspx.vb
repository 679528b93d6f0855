Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Drawing.Printing
Imports System.Text
Imports System.Globalization

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Builds a printable infertility report for one patient and places it in PrintAreaDiv. It
    ''' reads the Infertility.html template and fills its bracketed tokens in stages: hospital
    ''' details, patient details from the PT_NO request value, footer, doctor, and visit date. It
    ''' then fetches infertility rows using the mode given by the EntryFrom request value. For each
    ''' row it adds HTML sections and runs two more lookups, for obstetric history and semen
    ''' analysis. All sections collect in one StringBuilder, which replaces the [Details] token once
    ''' at the end. If any step throws, the error is logged and PrintAreaDiv is not assigned.
    ''' </summary>
    Private Sub Infertilityprint(ByVal ptno As String, ByVal visitno As String, ByVal docode As String, ByVal page As String, ByVal opnkey As String)
        ' Holds the working template text. String.Replace returns a new string, so every token
        ' fill is assigned back to this variable. If it were not, the replacement would be lost.
        Dim sContent As String = ""
        Dim infertilobj As New InfertilityBLL
        ' This table is reused. First it holds the patient record. Later it is overwritten with
        ' the infertility rows that drive the detail loop, so no patient column is read after that
        ' point.
        Dim infertiledt As New DataTable
        ' Refilled for every infertility row with that visit's obstetric history. It is read only
        ' while that row's section is being built.
        Dim obsthis As New DataTable
        ' Refilled for every infertility row with that visit's semen analysis rows. These are
        ' rendered as a table near the end of the row's section.
        Dim semeandt As New DataTable
        Dim _objPtManagementBLL As New PatientBLL

        Dim objgen As New GenFunction
        Dim objCrit As New Criteria
        Dim objDocDto As New DoctorDto
        Dim objDocBLL As New DoctorBLL
        Dim objApptBLL As New AppointmentBLL

        Dim docName As String
        Dim finaldate As String = ""

        '-----for vitalsign
        Dim vitptHt As String = ""
        Dim vitptWeight As String = ""
        ' BMI in kg/m². It is reset to zero at the start of each row's clinical section, so a row
        ' without a usable height or weight prints 0.00 rather than the previous row's value.
        Dim vitptBMI As Double
        '-----
        Dim strgdetail As New System.Text.StringBuilder
        strgdetail.Append("")
        Dim k As Integer = 1
        ' Holds the display text for the IN_PAIN code of the current row. It is set to empty
        ' before each mapping, so an unknown code prints an empty value after the Pain heading.
        Dim preg As String
        ' Holds the display text for the IN_CLOT code of the current row. The text is appended
        ' after the Clot heading.
        Dim vaginaldate As String
        ' Upper bound of the date range. It is filled from the ToD request value only in DSEARCH
        ' mode.
        Dim todatec As New Date
        ' Lower bound of the date range. It is filled from the FromD request value only in DSEARCH
        ' mode.
        Dim fromdatec As New Date
        Dim lastdate As New DateTime
        ' Everything up to the final PrintAreaDiv assignment is inside this block. Any failure
        ' along the way (missing template, missing column, bad cast) skips the assignment and goes
        ' to the logging handler.
        Try
            ' Clears and hides the page's own title area. The report title is supplied through the
            ' template's [TITLE] token instead.
            spTitle.InnerText = ""
            divtitle.Visible = False
            Dim strPath As String
            ' The template folder is the html directory under the application root, joined with a
            ' Windows path separator.
            strPath = Server.MapPath("~") & "\html\"

            ' The template must exist at this path. If it does not, opening it throws and the
            ' Catch handler logs the error, so nothing is rendered.
            Dim info As FileInfo = New FileInfo(strPath + "Infertility.html")
            Dim reader As StreamReader = info.OpenText()
            ' The whole file is read in one call and then HTML-decoded. Any entity-encoded
            ' characters in the template become literal markup before the tokens are replaced.
            sContent = Server.HtmlDecode(reader.ReadToEnd())

            ' The reader is closed right after the read, and before any replacement work, so the
            ' template file is not held open while the report is built.
            reader.Close()
            ' Hospital information is applied to the template text before the page-specific tokens
            ' are replaced.
            objgen.HospitalInformation(sContent, "")
            ' Each Replace call swaps every occurrence of the token. Here every [TITLE] becomes
            ' the fixed heading.
            sContent = sContent.Replace("[TITLE]", "INFERTILITY")
            '---Patient Informtn------
            infertiledt = _objPtManagementBLL.GetPatientById(Request("PT_NO"), "", "", "", "")
            ' The patient is looked up with the PT_NO request value, not with the ptno parameter.
            ' If no row comes back, the patient tokens are left in the template unchanged.
            If infertiledt.Rows.Count > 0 Then
                ' Only the first returned row is used for the patient header.
                sContent = sContent.Replace("[PatientID]", infertiledt.Rows(0).Item("PT_NO"))
                ' vbProperCase capitalises the first letter of each word and lowercases the rest.
                ' For example, "ABC DEF" becomes "Abc Def".
                sContent = sContent.Replace("[PatientName]", StrConv((infertiledt.Rows(0).Item("PTC_PTNAME")), vbProperCase))
                ' The two address parts are joined with a comma only when both are present.
                ' Otherwise they are concatenated directly, and a DBNull part becomes an empty
                ' string through ToString, so only the present part shows.
                If Not IsDBNull(infertiledt.Rows(0).Item("PTC_LOADD1")) And Not IsDBNull(infertiledt.Rows(0).Item("PTC_LOADD2")) Then
                    sContent = sContent.Replace("[Address1]", infertiledt.Rows(0).Item("PTC_LOADD1").ToString() & "," & infertiledt.Rows(0).Item("PTC_LOADD2").ToString())
                Else
                    ' At least one part is DBNull here, so no separator is inserted. If both are
                    ' DBNull, the token is replaced with an empty string.
                    sContent = sContent.Replace("[Address1]", infertiledt.Rows(0).Item("PTC_LOADD1").ToString() & infertiledt.Rows(0).Item("PTC_LOADD2").ToString())
                End If
                ' The second address line uses the same rule with parts 3 and 4: comma-joined when
                ' both exist, otherwise plain concatenation of whatever is present.
                If Not IsDBNull(infertiledt.Rows(0).Item("PTC_LOADD3")) And Not IsDBNull(infertiledt.Rows(0).Item("PTC_LOADD4")) Then
                    sContent = sContent.Replace("[Address2]", infertiledt.Rows(0).Item("PTC_LOADD3").ToString() & "," & infertiledt.Rows(0).Item("PTC_LOADD4").ToString())
                Else
                    sContent = sContent.Replace("[Address2]", infertiledt.Rows(0).Item("PTC_LOADD3").ToString() & infertiledt.Rows(0).Item("PTC_LOADD4").ToString())
                End If
                ' GetGender turns the stored sex value into the text printed for [Sex].
                sContent = sContent.Replace("[Sex]", GetGender(infertiledt.Rows(0).Item("PTC_SEX")))
                ' The stored age string uses unit letters that are expanded below.
                Dim regage As String = infertiledt.Rows(0).Item("PtAge").ToString()
                ' The replacements are case-sensitive and run in the order Y, M, D. None of the
                ' inserted words contains a capital M or D that a later step could match again.
                ' For example, "25Y 3M" becomes "25Years 3Months".
                regage = regage.Replace("Y", "Years")
                regage = regage.Replace("M", "Months")
                regage = regage.Replace("D", "Days")
                ' The expanded age fills [Age], for example "4Y 2M 10D" becomes "4Years 2Months
                ' 10Days".
                sContent = sContent.Replace("[Age]", regage)
                '-----
            End If
            '----Finish-------
            '----for footer name ,date and catchline-------
            sContent = sContent.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            ' The signed-in user's name from Session fills the footer and is proper-cased the same
            ' way as the patient name.
            sContent = sContent.Replace("[UserName]", StrConv((Session("UserName")), vbProperCase))
            '----for footer name ,date and catchline-------
            sContent = sContent.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            sContent = sContent.Replace("[UserName]", StrConv((Session("UserName")), vbProperCase))
            ' The doctor block is chosen in order. A DoCode request value is used first, then
            ' docName. If neither has a length above zero, the doctor tokens are blanked.
            If Len(Request("DoCode")) > 0 Then
                objCrit.Add("DoCode", "=", Request("DoCode"), "")
                ' Only the first doctor returned for the code criterion is used to fill the
                ' tokens.
                objDocDto = objDocBLL.Retrieve(objCrit)(0)
                sContent = sContent.Replace("[DoctorName]", objDocDto.DocName.ToString())
                sContent = sContent.Replace("[DocQualification]", objDocDto.DocQualification.ToString())
                sContent = sContent.Replace("[Speciality]", objDocDto.Speciality.ToString())
                ' The department line is prefixed with "Department of" and the department name is
                ' proper-cased, for example "GYNAECOLOGY" becomes "Department of Gynaecology".
                sContent = sContent.Replace("[Department]", "Department of " & StrConv(objDocDto.DepartmentName.ToString(), vbProperCase))
            ElseIf Len(docName) > 0 Then
                ' This branch uses docName as the DoCode criterion. Unlike the first branch, it
                ' adds a "Dr." prefix to the doctor name.
                objCrit.Add("DoCode", "=", docName, "")
                objDocDto = objDocBLL.Retrieve(objCrit)(0)
                sContent = sContent.Replace("[DoctorName]", "Dr." & objDocDto.DocName.ToString())
                sContent = sContent.Replace("[DocQualification]", objDocDto.DocQualification.ToString())
                sContent = sContent.Replace("[Speciality]", objDocDto.Speciality.ToString())
                sContent = sContent.Replace("[Department]", "Department of " & StrConv(objDocDto.DepartmentName.ToString(), vbProperCase))
            Else
                ' With no doctor code, a jQuery call is registered to hide the element with id
                ' hideAbleDRLbl on the client. The four doctor tokens are then replaced with empty
                ' strings so no bracketed text is printed.
                Dim objpg As New GenFunction
                objpg.RunScript(Me, "$('#hideAbleDRLbl').hide()", True)
                sContent = sContent.Replace("[DoctorName]", "")
                sContent = sContent.Replace("[DocQualification]", "")
                sContent = sContent.Replace("[Speciality]", "")
                sContent = sContent.Replace("[Department]", "")
            End If
            ' PatientDetails gets the template text after the patient, footer and doctor tokens
            ' have been filled.
            PatientDetails(sContent)


            ' The visit date is printed only when VisitDate is non-empty. It is parsed as
            ' dd/MM/yyyy and written back in the same pattern with the invariant culture.
            If Request("VisitDate") <> Nothing AndAlso Request("VisitDate") <> "" Then
                Dim visDate As New DateTime
                ' ConvertToDate is given the raw text, the target date and the expected pattern.
                ' visDate starts as the default Date, and its value after this call is what fills
                ' [DoVisit].
                objgen.ConvertToDate(Request("VisitDate"), visDate, "dd/MM/yyyy")
                sContent = sContent.Replace("[DoVisit]", visDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            Else
                ' With no visit date, the token is blanked so that the literal [DoVisit] does not
                ' appear in print.
                sContent = sContent.Replace("[DoVisit]", "")
            End If
            ' EntryFrom decides which rows are reported. DSEARCH uses a date range from FromD and
            ' ToD, VIEWALL passes no dates, and any other value (including none) asks for the
            ' single visit named by visitno and opnkey.
            If Request("EntryFrom") = "DSEARCH" Then
                ' Both range ends are parsed with the same dd/MM/yyyy pattern as the visit date
                ' before the range query runs.
                objgen.ConvertToDate(Request("FromD"), fromdatec, "dd/MM/yyyy")
                objgen.ConvertToDate(Request("ToD"), todatec, "dd/MM/yyyy")
                ' The date-range query is keyed on patient, range and doctor code. Each returned
                ' row becomes one dated section of the report.
                infertiledt = infertilobj.GetInfertilityDatabyDate(ptno, fromdatec, todatec, docode)
            ElseIf Request("EntryFrom") = "VIEWALL" Then
                ' VIEWALL uses the same query as the date search but passes Nothing for both dates
                ' instead of a range.
                infertiledt = infertilobj.GetInfertilityDatabyDate(ptno, Nothing, Nothing, docode)
            Else
                ' In single-visit mode, visitno and opnkey keep the values passed in. Those values
                ' are also used for the obstetric and semen lookups in the loop.
                infertiledt = infertilobj.GetInfertilityData(ptno, visitno, opnkey, docode)
            End If
            ' With no rows, [Details] is replaced by an empty builder. The husband and wife tokens
            ' are left unreplaced, because they are filled only inside this loop.
            If infertiledt.Rows.Count > 0 Then
                ' Each row appends its own block to strgdetail in row order, so the report lists
                ' visits in the order the query returned them.
                For i As Integer = 0 To infertiledt.Rows.Count - 1

                    ' In the multi-visit modes, each section starts with its visit date as a
                    ' sub-heading. visitno and opnkey are taken from the row, so the later lookups
                    ' match that visit. The parameters are ByVal, so the caller's values do not
                    ' change.
                    If Request("EntryFrom") = "DSEARCH" Or Request("EntryFrom") = "VIEWALL" Then
                        ' The If operator short-circuits, so CDate runs only when VSD_DATE is not
                        ' DBNull. A null date gives an empty heading instead of a cast error.
                        strgdetail.AppendLine("<br/><br/><div class='SubText'> " & If(IsDBNull(infertiledt.Rows(i).Item("VSD_DATE")), "", CDate(infertiledt.Rows(i).Item("VSD_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)) & "</div><br />")
                        ' Rebinding the visit keys here must happen before GetSemen_Data and
                        ' GetObst_Data below. Otherwise every section would show the first visit's
                        ' semen and obstetric data.
                        visitno = infertiledt.Rows(i).Item("VSC_SLNO")
                        opnkey = infertiledt.Rows(i).Item("OPN_KEY")
                    End If
                    ' Semen rows are fetched now but rendered only after the baseline scan table,
                    ' near the end of this row's section.
                    semeandt = infertilobj.GetSemen_Data(ptno, visitno, opnkey, docode)
                    ' The couple tokens always read Rows(0), and Replace removes the token on the
                    ' first pass. So the header shows the first row's husband and wife details,
                    ' and later iterations find nothing to replace.
                    sContent = sContent.Replace("[HUSBANDNAME]", IIf(IsDBNull(infertiledt.Rows(0).Item("IN_HUSNAME")), "", "Mr." & infertiledt.Rows(0).Item("IN_HUSNAME")))
                    sContent = sContent.Replace("[HUSOCCUPATION]", IIf(IsDBNull(infertiledt.Rows(0).Item("IN_HUSOCC")), "", infertiledt.Rows(0).Item("IN_HUSOCC")))
                    sContent = sContent.Replace("[HUSAGE]", IIf(IsDBNull(infertiledt.Rows(0).Item("IN_HUSAGE")), "", infertiledt.Rows(0).Item("IN_HUSAGE")))
                    ' The wife's name gets a "Mrs." prefix in the same way the husband's gets
                    ' "Mr.". A DBNull value leaves the token empty.
                    sContent = sContent.Replace("[WIFENAME]", IIf(IsDBNull(infertiledt.Rows(0).Item("IN_WIFENAME")), "", "Mrs." & infertiledt.Rows(0).Item("IN_WIFENAME")))
                    sContent = sContent.Replace("[WIFEOCCUPATION]", IIf(IsDBNull(infertiledt.Rows(0).Item("IN_WIFEOCC")), "", infertiledt.Rows(0).Item("IN_WIFEOCC")))
                    sContent = sContent.Replace("[WIFEAGE]", IIf(IsDBNull(infertiledt.Rows(0).Item("IN_WIFEAGE")), "", infertiledt.Rows(0).Item("IN_WIFEAGE")))


                    ' INFERTILITY code "P" prints "Primary". Any other non-null value prints
                    ' "Secondary".
                    If Not IsDBNull(infertiledt.Rows(i).Item("INFERTILITY")) Then
                        strgdetail.AppendLine("<div class='PrintSubTitle'>Infertility</div>" & IIf(infertiledt.Rows(i).Item("INFERTILITY").ToString() = "P", "Primary", "Secondary") & "")
                    End If

                    '--PrintSubTitleObst Data--------
                    obsthis = infertilobj.GetObst_Data(ptno, visitno, opnkey, docode)

                    ' The obstetric table is added only when the visit has at least one obstetric
                    ' row. Otherwise the heading is left out as well.
                    If obsthis.Rows.Count > 0 Then
                        strgdetail.AppendLine("<br /><div class='PrintSubTitle'>Obst H/O</div>")
                        ' The table has nine columns. The first header cell is blank and sits
                        ' above the numbered "P" label of each row.
                        strgdetail.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;margin-top:0px;border-spacing:0;'>")
                        strgdetail.AppendLine("<tr>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b> Spontaneous Conception</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>Treated</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>UPT</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b> Scan</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b> D & C</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>Live Birth</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b> Sex</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b> Age</b></td>")
                        strgdetail.AppendLine("</tr>")
                        ' One table row is written per obstetric record, in the order GetObst_Data
                        ' returned them.
                        For Each row As DataRow In obsthis.Rows
                            strgdetail.AppendLine("<tr style='height:25px;'>")
                            ' The serial number is shown with a "P" prefix, for example OBST_SLNO
                            ' 2 becomes "P2". Every cell in this row maps DBNull to an empty
                            ' string.
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("OBST_SLNO")), "", "P" & row.Item("OBST_SLNO")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("OBST_SPONTANIOUS")), "", row.Item("OBST_SPONTANIOUS")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("OBST_TREATED")), "", row.Item("OBST_TREATED")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("OBST_UPT")), "", row.Item("OBST_UPT")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("OBST_SCAN")), "", row.Item("OBST_SCAN")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("OBST_DC")), "", row.Item("OBST_DC")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("OBST_LBIRTH")), "", row.Item("OBST_LBIRTH")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("OBST_SEX")), "", row.Item("OBST_SEX")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("OBST_AGE")), "", row.Item("OBST_AGE")) & " </td>")
                            strgdetail.AppendLine("</tr>")
                        Next
                        ' Closes the obstetric table. It is emitted only inside the same branch
                        ' that opened it, so the markup stays balanced when there are no rows.
                        strgdetail.AppendLine("</table>")
                    End If
                    '--end of Obst Data--

                    If Not IsDBNull(infertiledt.Rows(i).Item("IN_PAIN")) Then
                        ' Reset before the mapping, so an IN_PAIN code outside the five handled
                        ' ones prints nothing after the heading.
                        preg = ""
                        ' Pain codes map as follows: L gives "+", N gives "++", H gives "+++", S
                        ' gives "Spasmodic" and C gives "Congestive".
                        If (infertiledt.Rows(i).Item("IN_PAIN").ToString() = "L") Then
                            preg = "+"
                        ElseIf (infertiledt.Rows(i).Item("IN_PAIN").ToString() = "N") Then
                            preg = "++"
                        ElseIf (infertiledt.Rows(i).Item("IN_PAIN").ToString() = "H") Then
                            preg = "+++"
                        ElseIf (infertiledt.Rows(i).Item("IN_PAIN").ToString() = "S") Then
                            preg = "Spasmodic"
                        ElseIf (infertiledt.Rows(i).Item("IN_PAIN").ToString() = "C") Then
                            preg = "Congestive"
                        End If
                        ' The pain text follows the heading div directly, without its own wrapper.
                        strgdetail.AppendLine("<div class='PrintSubTitle'>Pain</div>" & preg & "")
                    End If
                    ' Clot codes map to a different scale from pain: L gives "--", N gives "+", H
                    ' gives "++" and S gives "+++". C has no clot mapping.
                    If Not IsDBNull(infertiledt.Rows(i).Item("IN_CLOT")) Then
                        If (infertiledt.Rows(i).Item("IN_CLOT").ToString() = "L") Then
                            vaginaldate = "--"
                        ElseIf (infertiledt.Rows(i).Item("IN_CLOT").ToString() = "N") Then
                            vaginaldate = "+"
                        ElseIf (infertiledt.Rows(i).Item("IN_CLOT").ToString() = "H") Then
                            vaginaldate = "++"
                        ElseIf (infertiledt.Rows(i).Item("IN_CLOT").ToString() = "S") Then
                            vaginaldate = "+++"
                        End If
                        ' A line break comes before the Clot heading so it starts below the pain
                        ' text.
                        strgdetail.AppendLine("<br/><div class='PrintSubTitle'>Clot</div>" & vaginaldate & "")
                    End If
                    ' This table holds the marital, medical, laparoscopy, hysteroscopy,
                    ' galactorrhea, hirsutism and baseline scan rows. It is always opened, so an
                    ' empty table is emitted when none of those sections applies.
                    strgdetail.AppendLine("<table style='width:80%;margin-top:10px;'>")
                    '-----Menstual History-----------

                    If Not IsDBNull(infertiledt.Rows(i).Item("INFERTILITY")) Then
                        ' The "Married for" row appears if either the year or the month part is
                        ' present. A missing part is omitted, so a record with only 3 months
                        ' prints "3 Months".
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_MYEAR")) Or Not IsDBNull(infertiledt.Rows(i).Item("IN_MMONTH")) Then
                            ' Years carry a trailing space so the month part reads on naturally.
                            ' For example, 2 years and 6 months prints "2 Years 6 Months".
                            strgdetail.AppendLine("<tr><td style='width:25%;'>Married for </td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_MYEAR")), "", infertiledt.Rows(i).Item("IN_MYEAR") & " Years ") & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_MMONTH")), "", infertiledt.Rows(i).Item("IN_MMONTH") & " Months") & "</td></tr>")
                        End If
                        ' The "Trying for" row follows the same rule as "Married for": it is shown
                        ' if either part is present, and missing parts are dropped.
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_TYEAR")) Or Not IsDBNull(infertiledt.Rows(i).Item("IN_TMONTH")) Then
                            strgdetail.AppendLine("<tr><td>Trying for </td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_TYEAR")), "", infertiledt.Rows(i).Item("IN_TYEAR") & " Years ") & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_TMONTH")), "", infertiledt.Rows(i).Item("IN_TMONTH") & " Months") & "</td></tr>")
                        End If
                        ' The LMP row is written only for a non-null date, formatted dd/MM/yyyy
                        ' with the invariant culture.
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_LMPDATE")) Then
                            strgdetail.AppendLine("<tr><td>L M P </td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_LMPDATE")), "", CDate(infertiledt.Rows(i).Item("IN_LMPDATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)) & "</td></tr>")
                        End If
                        ' The Medical History sub-heading is written only if at least one of the
                        ' five condition flags equals "Y". This matches the individual rows below,
                        ' which are also written only for "Y".
                        If infertiledt.Rows(i).Item("IN_PRESS").ToString() = "Y" Or infertiledt.Rows(i).Item("IN_DM").ToString() = "Y" Or infertiledt.Rows(i).Item("IN_DB").ToString() = "Y" Or infertiledt.Rows(i).Item("IN_THYROID").ToString() = "Y" Or infertiledt.Rows(i).Item("IN_ILLNESS").ToString() = "Y" Then
                            strgdetail.AppendLine("<tr><td colspan='3'><div class='PrintSubTitle'>Medical History</div></td></tr>")
                        End If
                        ' Each condition row appears only for "Y". Because of that guard, the
                        ' inner test always shows "Yes", followed by " - " and the stored detail
                        ' when one exists.
                        If infertiledt.Rows(i).Item("IN_PRESS").ToString() = "Y" Then
                            ' DBNull detail text is dropped, so a flagged condition with no notes
                            ' prints just "Yes".
                            strgdetail.AppendLine("<tr><td>Pressure</td><td>:</td><td>" & IIf(infertiledt.Rows(i).Item("IN_PRESS").ToString() = "Y", "Yes", "No") & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_PRESSDATA")), "", " - " & infertiledt.Rows(i).Item("IN_PRESSDATA")) & "</td></tr>")
                        End If
                        If infertiledt.Rows(i).Item("IN_DM").ToString() = "Y" Then
                            strgdetail.AppendLine("<tr><td>DM</td><td>:</td><td>" & IIf(infertiledt.Rows(i).Item("IN_DM").ToString() = "Y", "Yes", "No") & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_DMDATA")), "", " - " & infertiledt.Rows(i).Item("IN_DMDATA")) & "</td></tr>")
                        End If
                        If infertiledt.Rows(i).Item("IN_DB").ToString() = "Y" Then
                            strgdetail.AppendLine("<tr><td>T B</td><td>:</td><td>" & IIf(infertiledt.Rows(i).Item("IN_DB").ToString() = "Y", "Yes", "No") & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_DBDATA")), "", " - " & infertiledt.Rows(i).Item("IN_DBDATA")) & "</td></tr>")
                        End If
                        If infertiledt.Rows(i).Item("IN_THYROID").ToString() = "Y" Then
                            strgdetail.AppendLine("<tr><td>Thyroid</td><td>:</td><td>" & IIf(infertiledt.Rows(i).Item("IN_THYROID").ToString() = "Y", "Yes", "No") & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_THYROIDDATA")), "", " - " & infertiledt.Rows(i).Item("IN_THYROIDDATA")) & "</td></tr>")
                        End If
                        ' IN_ILLNESS is checked for DBNull before it is compared directly with
                        ' "Y". The other four flags are compared through ToString, which turns
                        ' DBNull into an empty string.
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_ILLNESS")) AndAlso infertiledt.Rows(i).Item("IN_ILLNESS") = "Y" Then
                            ' Free-text illness details are placed in a wrapping, top-aligned cell
                            ' so long notes break onto several lines instead of widening the
                            ' table.
                            strgdetail.AppendLine("<tr><td style='vertical-align:top;'>Other medical Illness</td><td style='vertical-align:top;'>:</td><td style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & IIf(infertiledt.Rows(i).Item("IN_ILLNESS").ToString() = "Y", "Yes", "No") & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_ILLNESSDATA")), "", " - " & infertiledt.Rows(i).Item("IN_ILLNESSDATA")) & "</td></tr>")
                        End If
                    End If
                    '-----End Of Menstrual History----
                    '-----LAP----------------------------
                    If Not IsDBNull(infertiledt.Rows(i).Item("IN_LAP_DATE")) Then
                        ' The laparoscopy block is keyed on the laparoscopy date. Without a date,
                        ' none of its findings are printed, even if they are stored.
                        strgdetail.AppendLine("<tr><td colspan='3'><div class='PrintSubTitle'>Laparoscopy</div></td></tr>")
                        ' The date is written in the dd/MM/yyyy format used throughout the report.
                        strgdetail.AppendLine("<tr><td>Date</td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_LAP_DATE")), "", CDate(infertiledt.Rows(i).Item("IN_LAP_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)) & "</td></tr>")
                        ' Each finding row is added only when its main value is non-null. A " - "
                        ' and the detail column are added when that detail is present.
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_LAP_UTRUS")) Then
                            strgdetail.AppendLine("<tr><td>Uterus</td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_LAP_UTRUS")), "", infertiledt.Rows(i).Item("IN_LAP_UTRUS")) & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_LAP_UTRUSDATA")), "", " - " & infertiledt.Rows(i).Item("IN_LAP_UTRUSDATA")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_LAP_ROVARY")) Then
                            strgdetail.AppendLine("<tr><td>Right Overy</td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_LAP_ROVARY")), "", infertiledt.Rows(i).Item("IN_LAP_ROVARY")) & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_LAP_ROVARYDATA")), "", " - " & infertiledt.Rows(i).Item("IN_LAP_ROVARYDATA")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_LAP_LOVARY")) Then
                            strgdetail.AppendLine("<tr><td>Left Overy</td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_LAP_LOVARY")), "", infertiledt.Rows(i).Item("IN_LAP_LOVARY")) & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_LAP_LOVARYDATA")), "", " - " & infertiledt.Rows(i).Item("IN_LAP_LOVARYDATA")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_LAP_CYSTECTOMY")) Then
                            strgdetail.AppendLine("<tr><td>Cystectomy</td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_LAP_CYSTECTOMY")), "", infertiledt.Rows(i).Item("IN_LAP_CYSTECTOMY")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_LAP_LOD")) Then
                            ' LOD is shown as "Yes" only for "Y". Any other non-null value shows
                            ' "No".
                            strgdetail.AppendLine("<tr><td>L O D</td><td>:</td><td>" & IIf(infertiledt.Rows(i).Item("IN_LAP_LOD").ToString() = "Y", "Yes", "No") & "</td></tr>")
                        End If

                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_LAP_RTUBE")) Then
                            strgdetail.AppendLine("<tr><td>Right Tube </td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_LAP_RTUBE")), "", infertiledt.Rows(i).Item("IN_LAP_RTUBE")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_LAP_LTUBE")) Then
                            strgdetail.AppendLine("<tr><td>Left Tube </td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_LAP_LTUBE")), "", infertiledt.Rows(i).Item("IN_LAP_LTUBE")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_LAP_ADHESION")) Then
                            strgdetail.AppendLine("<tr><td>Adhesion</td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_LAP_ADHESION")), "", infertiledt.Rows(i).Item("IN_LAP_ADHESION")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_LAP_ENDOMETRIOSIS")) Then
                            strgdetail.AppendLine("<tr><td>Endometriosis</td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_LAP_ENDOMETRIOSIS")), "", infertiledt.Rows(i).Item("IN_LAP_ENDOMETRIOSIS")) & "</td></tr>")
                        End If
                        ' The free-text "Other" laparoscopy note goes in a wrapping cell like the
                        ' other long remarks.
                        If Not IsDBNull(infertiledt.Rows(i).Item("IFC_SURLSOTHER")) Then
                            strgdetail.AppendLine("<tr><td style='vertical-align:top;'>Other</td><td style='vertical-align:top;'>:</td><td style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IFC_SURLSOTHER")), "", infertiledt.Rows(i).Item("IFC_SURLSOTHER")) & "</td></tr>")
                        End If
                    End If
                    '-------END OF LAP-------------

                    If Not IsDBNull(infertiledt.Rows(i).Item("IN_HYS_CAVITY")) Then
                        ' The hysteroscopy heading and its single combined line appear only when
                        ' the cavity value exists.
                        strgdetail.AppendLine("<tr><td colspan='3'><div class='PrintSubTitle'>Hysteroscopy</div></td></tr>")
                        ' The " - " separator is always written here, so a cavity value without
                        ' detail prints with a trailing dash.
                        strgdetail.AppendLine("<tr><td colspan='3'>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_HYS_CAVITY")), "", infertiledt.Rows(i).Item("IN_HYS_CAVITY")) & " - " & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_HYS_CAVITYDATA")), "", infertiledt.Rows(i).Item("IN_HYS_CAVITYDATA")) & "</td></tr>")
                    End If
                    ' Galactorrhea and hirsutism are each shown as a heading plus one full-width
                    ' cell, and only when their value is present.
                    If Not IsDBNull(infertiledt.Rows(i).Item("IN_GALACTORHEA")) Then
                        strgdetail.AppendLine("<tr><td colspan='3'><div class='PrintSubTitle'>Galactorrhea</div></td></tr>")
                        strgdetail.AppendLine("<tr><td colspan='3'>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_GALACTORHEA")), "", infertiledt.Rows(i).Item("IN_GALACTORHEA")) & "</td></tr>")
                    End If
                    ' The hirsutism section follows the same pattern as galactorrhea: heading and
                    ' value only when IN_HIRSUITISM is non-null.
                    If Not IsDBNull(infertiledt.Rows(i).Item("IN_HIRSUITISM")) Then
                        strgdetail.AppendLine("<tr><td colspan='3'><div class='PrintSubTitle'>Hirsutism</div></td></tr>")
                        strgdetail.AppendLine("<tr><td colspan='3'>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_HIRSUITISM")), "", infertiledt.Rows(i).Item("IN_HIRSUITISM")) & "</td></tr>")
                    End If
                    ' The baseline scan section depends on IN_BAS_SCAN. Uterus, ovary and other
                    ' findings are printed only within it.
                    If Not IsDBNull(infertiledt.Rows(i).Item("IN_BAS_SCAN")) Then
                        strgdetail.AppendLine("<tr><td colspan='3'><div class='PrintSubTitle'>Baseline Scan</div></td></tr>")
                        ' This repeats the outer null test, so the Base Line row is always written
                        ' once the section is entered.
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_BAS_SCAN")) Then
                            strgdetail.AppendLine("<tr><td>Base Line </td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_BAS_SCAN")), "", infertiledt.Rows(i).Item("IN_BAS_SCAN")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_BAS_UTRUS")) Then
                            ' The uterus detail is read from the IN_BAS_UTRYSDATA column, spelled
                            ' as it stands.
                            strgdetail.AppendLine("<tr><td>Uterus</td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_BAS_UTRUS")), "", infertiledt.Rows(i).Item("IN_BAS_UTRUS")) & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_BAS_UTRYSDATA")), "", " - " & infertiledt.Rows(i).Item("IN_BAS_UTRYSDATA")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_BAS_ROVARY")) Then
                            strgdetail.AppendLine("<tr><td>Right Overy</td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_BAS_ROVARY")), "", infertiledt.Rows(i).Item("IN_BAS_ROVARY")) & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_BAS_ROVARYDATA")), "", " - " & infertiledt.Rows(i).Item("IN_BAS_ROVARYDATA")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IN_BAS_LOVARY")) Then
                            strgdetail.AppendLine("<tr><td>Left Overy</td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_BAS_LOVARY")), "", infertiledt.Rows(i).Item("IN_BAS_LOVARY")) & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_BAS_LOVARYDATA")), "", " - " & infertiledt.Rows(i).Item("IN_BAS_LOVARYDATA")) & "</td></tr>")
                        End If
                        ' Baseline "Others" notes go in a wrapping cell like the laparoscopy
                        ' notes.
                        If Not IsDBNull(infertiledt.Rows(i).Item("IFC_SURBSOTHER")) Then
                            strgdetail.AppendLine("<tr><td style='vertical-align:top;'>Others</td><td style='vertical-align:top;'>:</td><td style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IFC_SURBSOTHER")), "", infertiledt.Rows(i).Item("IFC_SURBSOTHER")) & "</td></tr>")
                        End If
                    End If
                    ' Closes the findings table that was opened before the marital history rows.
                    strgdetail.AppendLine("</table>")
                    '--End Of Baseline Scan---------------

                    'semen data start'
                    If semeandt.Rows.Count > 0 Then
                        ' The semen table is added only when the visit has semen rows. It sits
                        ' after the findings table and before the semen remarks.
                        strgdetail.AppendLine("<br /><div class='PrintSubTitle'>Semen Analysis</div>")
                        ' The table has twelve columns, in the same order as the cells written for
                        ' each row below.
                        strgdetail.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;margin-top:0px;border-spacing:0;'>")
                        strgdetail.AppendLine("<tr>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>Sl#</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>Date</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>Volume</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>Viscosity</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b> Total sperm count</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>Active Motile</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>Sluggish Motile</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>Dead</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>PUS</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>RBC</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>Normal</b></td>")
                        strgdetail.AppendLine("<td class='TableHead' style='font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>Abnormal</b></td>")
                        strgdetail.AppendLine("</tr>")
                        ' One row per semen analysis, in the order GetSemen_Data returned them.
                        For Each row As DataRow In semeandt.Rows
                            strgdetail.AppendLine("<tr style='height:25px;'>")
                            ' DBNull values print as empty cells in every column.
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("ISN_SLNO")), "", row.Item("ISN_SLNO")) & " </td>")
                            ' The date cell uses If, not IIf, so CDate is evaluated only for a
                            ' non-null ISD_DATE.
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & If(IsDBNull(row.Item("ISD_DATE")), "", CDate(row.Item("ISD_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("ISC_VOLUME")), "", row.Item("ISC_VOLUME")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("ISC_VISCOSITY")), "", row.Item("ISC_VISCOSITY")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("ISC_TOTSPERMCNT")), "", row.Item("ISC_TOTSPERMCNT")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("ISN_ACTIVEMOT")), "", row.Item("ISN_ACTIVEMOT")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("ISN_SLUGGMOT")), "", row.Item("ISN_SLUGGMOT")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("ISN_DEAD")), "", row.Item("ISN_DEAD")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("ISC_PUS")), "", row.Item("ISC_PUS")) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("ISC_RBC")), "", row.Item("ISC_RBC")) & " </td>")
                            ' Val reads the leading number of the text and ignores what follows.
                            ' For example, "45%" prints 45, and text that does not start with a
                            ' number prints 0.
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("ISN_NORMAL")), "", Val(row.Item("ISN_NORMAL").ToString())) & " </td>")
                            strgdetail.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: middle;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & IIf(IsDBNull(row.Item("ISN_ABNORMAL")), "", Val(row.Item("ISN_ABNORMAL").ToString())) & " </td>")
                            strgdetail.AppendLine("</tr>")
                        Next
                        ' Closes the semen table inside the branch that opened it.
                        strgdetail.AppendLine("</table>")
                    End If

                    ' Semen remarks appear under their own heading in a wrapping div, only when
                    ' present.
                    If Not IsDBNull(infertiledt.Rows(i).Item("IN_SEMREMARKS")) Then
                        strgdetail.AppendLine("<div class='PrintSubTitle'>Remarks</div><div style='word-wrap:break-word;max-width:99%;white-space:normal;vertical-align:top;'>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_SEMREMARKS")), "", infertiledt.Rows(i).Item("IN_SEMREMARKS")) & "</div>")
                    End If
                    ' Morphology prints the value, followed by " - " and its detail when the
                    ' detail exists.
                    If Not IsDBNull(infertiledt.Rows(i).Item("IN_MORPHOLOGY")) Then
                        strgdetail.AppendLine("<div class='PrintSubTitle'>Morphology</div>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_MORPHOLOGY")), "", infertiledt.Rows(i).Item("IN_MORPHOLOGY")) & IIf(IsDBNull(infertiledt.Rows(i).Item("IN_MORPHOLOGYDATA")), "", " - " & infertiledt.Rows(i).Item("IN_MORPHOLOGYDATA")) & "")
                    End If
                    ' The follicular study block is keyed on its date. Without IFD_FSDATE, none of
                    ' the other follicular fields are printed.
                    If Not IsDBNull(infertiledt.Rows(i).Item("IFD_FSDATE")) Then
                        strgdetail.AppendLine("<div class='PrintSubTitle'>Follicular Study</div>")
                        ' A separate table for the follicular study keeps its label column at 25%
                        ' width, independent of the findings table above.
                        strgdetail.AppendLine("<table style='width:80%;'>")

                        ' The date row is always the first row of the block, formatted dd/MM/yyyy.
                        strgdetail.AppendLine("<tr><td style='width:25%;'>Date</td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IFD_FSDATE")), "", CDate(infertiledt.Rows(i).Item("IFD_FSDATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)) & "</td></tr>")
                        If Not IsDBNull(infertiledt.Rows(i).Item("IFN_FSDAY")) Then
                            strgdetail.AppendLine("<tr><td>Day</td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IFN_FSDAY")), "", infertiledt.Rows(i).Item("IFN_FSDAY")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IFN_FSENDOM")) Then
                            ' Endometrium is printed as the value, a space, and the unit from
                            ' IFC_FSUNIT when that unit is present.
                            strgdetail.AppendLine("<tr><td>Endometrium</td><td>:</td><td>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IFN_FSENDOM")), "", infertiledt.Rows(i).Item("IFN_FSENDOM")) & " " & IIf(IsDBNull(infertiledt.Rows(i).Item("IFC_FSUNIT")), "", infertiledt.Rows(i).Item("IFC_FSUNIT")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IFC_FSROV")) Then
                            strgdetail.AppendLine("<tr><td style='vertical-align:top;'>Right Overy</td><td style='vertical-align:top;'>:</td><td style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IFC_FSROV")), "", infertiledt.Rows(i).Item("IFC_FSROV")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IFC_FSLOV")) Then
                            strgdetail.AppendLine("<tr><td style='vertical-align:top;'>Left Overy</td><td style='vertical-align:top;'>:</td><td style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IFC_FSLOV")), "", infertiledt.Rows(i).Item("IFC_FSLOV")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IFC_FSPOM")) Then
                            strgdetail.AppendLine("<tr><td style='vertical-align:top;'>Plan of management</td><td style='vertical-align:top;'>:</td><td style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IFC_FSPOM")), "", infertiledt.Rows(i).Item("IFC_FSPOM")) & "</td></tr>")
                        End If
                        If Not IsDBNull(infertiledt.Rows(i).Item("IFC_FSREMARKS")) Then
                            strgdetail.AppendLine("<tr><td style='vertical-align:top;'>Remarks</td><td style='vertical-align:top;'>:</td><td style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & IIf(IsDBNull(infertiledt.Rows(i).Item("IFC_FSREMARKS")), "", infertiledt.Rows(i).Item("IFC_FSREMARKS")) & "</td></tr>")
                        End If
                        strgdetail.AppendLine("</table>")
                    End If

                    ' Each row's fixed clinical summary is assembled in its own string, then
                    ' appended to the builder. It is always added after the conditional sections,
                    ' whichever of those were present.
                    Dim tableData As String = ""
                    tableData += "   <div id='divInfertility' style='width: 100%; padding: 10px;"
                    tableData += "                       box-sizing: border-box;'>"
                    tableData += "                       <table style='width: 100%;'>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   Chief Complaints"
                    tableData += "                               </td>"
                    ' Only the chief complaint is HTML-encoded, so characters such as < or & in it
                    ' display as text.
                    tableData += "                               <td style='width: 80%;'>" & HttpUtility.HtmlEncode(infertiledt.Rows(i).Item("IFC_CHIEFCOMPLAINT").ToString()) & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Married Life"
                    tableData += "                               </td>"
                    ' Plain ToString turns DBNull into an empty cell, so these summary rows are
                    ' always present even when they are blank.
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_MARRIEDLIFR").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Medical History"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_MEDICALHISTORY").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Surgical History"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_SURGICALHISTORY").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Previous Infertility Treatment"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_PREVTREATMENT").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                       </table>"
                    tableData += "                       <div class='SubText'>"
                    tableData += "                           MENSTRUAL HISTORY</div>"
                    tableData += "                       <table style='width: 100%;'>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   LMP"
                    tableData += "                               </td>"
                    ' LMP and PMP are formatted through GetDateString with the dd/MM/yyyy pattern.
                    ' DBNull produces an empty cell instead.
                    If Not IsDBNull(infertiledt.Rows(i).Item("IFD_LMP")) Then
                        tableData += "                               <td>" & objgen.GetDateString(infertiledt.Rows(i).Item("IFD_LMP"), "dd/MM/yyyy") & "</td>"
                    Else
                        ' The empty cell keeps the row's two-column shape when there is no LMP.
                        tableData += "                               <td></td>"
                    End If
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   PMP"
                    tableData += "                               </td>"
                    If Not IsDBNull(infertiledt.Rows(i).Item("IFD_PMP")) Then
                        tableData += "                               <td>" & objgen.GetDateString(infertiledt.Rows(i).Item("IFD_PMP"), "dd/MM/yyyy") & "</td>"
                    Else
                        tableData += "                               <td></td>"
                    End If
                    tableData += "                           </tr>"
                    tableData += "                       </table>"
                    tableData += "                       <div class='SubText'>"
                    tableData += "                           CYCLES</div>"
                    tableData += "                       <table style='width: 100%;'>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += IIf(infertiledt.Rows(i).Item("IFC_CYCLE").ToString() = "R", "Regular", IIf(infertiledt.Rows(i).Item("IFC_CYCLE").ToString() = "I", "Irregular", "")) & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Remarks"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_CYCLEREMARKS").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                       </table>"
                    tableData += "                       <div class='SubText'>"
                    tableData += "                           OBSTETRICS HISTORY</div>"
                    tableData += "                       <table style='width: 100%;'>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   P"
                    tableData += "                               </td>"
                    ' P, L, A and E are printed exactly as stored, one row each.
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFN_P").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   L"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFN_L").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   A"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFN_A").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   E"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFN_E").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                       </table>"
                    tableData += "                       <table style='width: 100%;'>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   LCB"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_LCB").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Family History"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_FAMILYHISTORY").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Drug History"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_DRUGHISTORY").ToString() & " </td>"
                    tableData += "                           </tr>"
                    tableData += "                       </table>"
                    tableData += "                       <div class='SubText'>"
                    tableData += "                           DETAILS OF HUSBAND</div>"
                    tableData += "                       <table style='width: 100%;'>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   Age"
                    tableData += "                               </td>"
                    ' The husband's age here comes from the current row, while the header's
                    ' [HUSAGE] token was taken from the first row.
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IN_HUSAGE").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Smoking"
                    tableData += "                               </td>"
                    ' Smoking shows "Yes" for Y, "No" for N, and is blank for anything else.
                    tableData += "                               <td>" & IIf(infertiledt.Rows(i).Item("IFC_SMOKING").ToString() = "Y", "Yes", IIf(infertiledt.Rows(i).Item("IFC_SMOKING").ToString() = "N", "No", "")) & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Remarks"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_INFERTREMARKS").ToString() & " </td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Alcoholic"
                    tableData += "                               </td>"
                    ' Alcohol status maps A to "Alcoholic", N to "Non-Alcoholic", O to
                    ' "Occasional", and anything else to blank.
                    tableData += "                               <td>" & IIf(infertiledt.Rows(i).Item("IFC_ALCOHOLIC").ToString() = "A", "Alcoholic", IIf(infertiledt.Rows(i).Item("IFC_ALCOHOLIC").ToString() = "N", "Non-Alcoholic", IIf(infertiledt.Rows(i).Item("IFC_ALCOHOLIC").ToString() = "O", "Occasional", ""))) & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Past Medical History"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_PASTMEDHISTORY").ToString() & " </td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Past Surgical History"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_PASTSURGHISTORY").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                       </table>"
                    tableData += "                       <div class='SubText'>"
                    tableData += "                           SEXUAL FUNCTION</div>"
                    tableData += "                       <table style='width: 100%;'>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   Dyspareunia"
                    tableData += "                               </td>"
                    ' Dyspareunia, coital dysfunction and knowledge of the fertile period all use
                    ' A for "Absent" and P for "Present". Any other value leaves the cell blank.
                    tableData += "                               <td>" & IIf(infertiledt.Rows(i).Item("IFC_DYSPAREUNIA").ToString() = "A", "Absent", IIf(infertiledt.Rows(i).Item("IFC_DYSPAREUNIA").ToString() = "P", "Present", "")) & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Coital dysfunction"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & IIf(infertiledt.Rows(i).Item("IFC_COITALDYSINFUNCTION").ToString() = "A", "Absent", IIf(infertiledt.Rows(i).Item("IFC_COITALDYSINFUNCTION").ToString() = "P", "Present", "")) & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Knowledge of fertile period"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & IIf(infertiledt.Rows(i).Item("IFC_KNOWLEDGE").ToString() = "A", "Absent", IIf(infertiledt.Rows(i).Item("IFC_KNOWLEDGE").ToString() = "P", "Present", "")) & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                       </table>"
                    tableData += "                       <div class='SubText'>"
                    tableData += "                           CLINICAL EVALUATION</div>"
                    tableData += "                       <table style='width: 100%;'>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   Weight"
                    tableData += "                               </td>"
                    ' Weight and height are printed as stored, with units appended. The units are
                    ' added even when the value is empty.
                    tableData += "                               <td style='width: 10%;'>" & infertiledt.Rows(i).Item("IFN_WEIGHT").ToString() & " kg</td>"
                    tableData += "                               <td style='width: 15%;'>"
                    tableData += "                                   Height "
                    tableData += "                                   " & infertiledt.Rows(i).Item("IFN_HEIGHT").ToString() & " cm"
                    tableData += "                               </td>"
                    ' The reset is needed because vitptBMI is declared once for the whole method
                    ' and is reused on every row.
                    vitptBMI = 0
                    ' BMI is calculated only when both values parse to numbers above zero, which
                    ' avoids dividing by zero. Val reads a leading number, so "160 cm" counts as
                    ' 160.
                    If Val(infertiledt.Rows(i).Item("IFN_WEIGHT").ToString()) > 0 And Val(infertiledt.Rows(i).Item("IFN_HEIGHT").ToString()) > 0 Then
                        Dim htcal As Double
                        ' Height in centimetres is converted to metres and squared. For example,
                        ' 160 cm becomes 1.6 × 1.6 = 2.56.
                        htcal = Val(infertiledt.Rows(i).Item("IFN_HEIGHT").ToString()) / 100 * (Val(infertiledt.Rows(i).Item("IFN_HEIGHT").ToString()) / 100)
                        ' Weight divided by the squared height. For example, 60 kg / 2.56 =
                        ' 23.4375.
                        vitptBMI = (Val(infertiledt.Rows(i).Item("IFN_WEIGHT").ToString()) / htcal)
                    End If
                    tableData += "                               <td style='width: 55%;'>"
                    tableData += "                                   BMI"
                    ' FormatNumber rounds to two decimals, so 23.4375 prints as 23.44 kg/m². A row
                    ' without a BMI prints 0.00.
                    tableData += "                                  " & FormatNumber(vitptBMI, 2) & "  (kg/m<sup>2</sup>)"
                    tableData += "                               </td>"
                    tableData += "                           </tr>"
                    tableData += "                       </table>"
                    tableData += "                       <table style='width: 100%;'>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   General Examination"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_GENERALEXAM").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   Breast Examination"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_BREASTEXAM").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   Abdominal Examination"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_ABDOMINALEXAM").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                       </table>"
                    tableData += "                       <div class='SubText'>"
                    tableData += "                           LOCAL EXAMINATION</div>"
                    tableData += "                       <table style='width: 100%;'>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   SUI"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & IIf(infertiledt.Rows(i).Item("IFC_SUI").ToString() = "A", "Absent", IIf(infertiledt.Rows(i).Item("IFC_SUI").ToString() = "P", "Present", "")) & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Remarks"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_LOCALREMARKS").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Vulva"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_VULVA").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Vagina"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_VAGINA").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Per Speculum"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_PERSPECULUM").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Per Vaginal Examination"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_PERVIGINALEXAM").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                       </table>"
                    tableData += "                       <div class='SubText'>"
                    tableData += "                           INVESTIGATIONS</div>"
                    tableData += "                       <table style='width: 100%;'>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   Blood"
                    tableData += "                               </td>"
                    tableData += "                               <td style='width: 20%;'>" & infertiledt.Rows(i).Item("IFC_BLOOD").ToString() & "</td>"
                    tableData += "                               <td style='width: 10%; text-align: right;'>"
                    tableData += "                                   Urine"
                    tableData += "                               </td>"
                    tableData += "                               <td style='width: 20%;'>" & infertiledt.Rows(i).Item("IFC_URINE").ToString() & "</td>"
                    tableData += "                               <td style='width: 10%; text-align: right;'>"
                    tableData += "                                   USG"
                    tableData += "                               </td>"
                    tableData += "                               <td style='width: 20%;'>" & infertiledt.Rows(i).Item("IFC_USG").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   Semen Analysis"
                    tableData += "                               </td>"
                    tableData += "                               <td style='width: 20%;'>" & infertiledt.Rows(i).Item("IFC_SEMEN").ToString() & "</td>"
                    tableData += "                               <td style='width: 10%; text-align: right;'>"
                    tableData += "                                   HSG"
                    tableData += "                               </td>"
                    tableData += "                               <td style='width: 20%;'>" & infertiledt.Rows(i).Item("IFC_HSG").ToString() & "</td>"
                    tableData += "                               <td style='width: 10%;'>"
                    tableData += "                               </td>"
                    tableData += "                               <td>"
                    tableData += "                               </td>"
                    tableData += "                           </tr>"
                    tableData += "                       </table>"
                    tableData += "                       <table style='width: 100%;'>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   Diagnsosis"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_DISGNOSIS").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Nutritional Status"
                    tableData += "                               </td>"
                    tableData += "                               <td>"
                    tableData += "                                   <table style='width: 100%;' class='CommonTable' cellspacing='0' cellpadding='5'>"
                    tableData += "                                       <tr>"
                    ' Nutritional status gets one cell per flag set to "Y". With no flags set, the
                    ' inner row stays empty.
                    If infertiledt.Rows(i).Item("IFC_WELLBUILT").ToString() = "Y" Then
                        tableData += "                                           <td style='width: 15%;'> Well Built</td>"
                    End If
                    If infertiledt.Rows(i).Item("IFC_UNDERWEIGHT").ToString() = "Y" Then
                        tableData += "                                           <td style='width: 15%;'> Under Weight</td>"
                    End If
                    If infertiledt.Rows(i).Item("IFC_OVERWEIGHT").ToString() = "Y" Then
                        tableData += "                                           <td style='width: 15%;'> Over Weight</td>"
                    End If
                    If infertiledt.Rows(i).Item("IFC_OBESE").ToString() = "Y" Then
                        tableData += "                                           <td style='width: 15%;'> Obese</td>"
                    End If
                    If infertiledt.Rows(i).Item("IFC_MORBIDOBESE").ToString() = "Y" Then
                        tableData += "                                           <td style='width: 15%;'> Morbid Obese</td>"
                    End If
                    ' The inner row is closed whether or not any cells were added.
                    tableData += "                                       </tr>"
                    tableData += "                                   </table>"
                    tableData += "                               </td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Therapeutic Diet"
                    tableData += "                               </td>"
                    tableData += "                               <td>"
                    tableData += "                                   <table style='width: 100%;' class='CommonTable' cellspacing='0' cellpadding='5'>"
                    tableData += "                                       <tr>"
                    ' Therapeutic diets follow the same rule: one cell for each diet flag equal to
                    ' "Y".
                    If infertiledt.Rows(i).Item("IFC_DIABETICDIET").ToString() = "Y" Then
                        tableData += "                                           <td style='width: 15%;'> Diabetic Diet</td>"
                    End If
                    If infertiledt.Rows(i).Item("IFC_PCODIET").ToString() = "Y" Then
                        tableData += "                                           <td style='width: 15%;'> PCOS Diet</td>"
                    End If
                    If infertiledt.Rows(i).Item("IFC_IRONRICH").ToString() = "Y" Then
                        tableData += "                                           <td style='width: 15%;'> Iron Rich Diet</td>"
                    End If
                    If infertiledt.Rows(i).Item("IFC_LOWSODIUM").ToString() = "Y" Then
                        tableData += "                                           <td style='width: 15%;'> Low Sodium</td>"
                    End If
                    If infertiledt.Rows(i).Item("IFC_LOWCHOLESTROL").ToString() = "Y" Then
                        tableData += "                                           <td style='width: 15%;'> Low Cholestrol</td>"
                    End If
                    If infertiledt.Rows(i).Item("IFC_HIGHPROTEIN").ToString() = "Y" Then
                        tableData += "                                           <td style='width: 15%;'>High Protein Diet</td>"
                    End If
                    tableData += "                                       </tr>"
                    tableData += "                                   </table>"
                    tableData += "                               </td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td style='width: 20%;'>"
                    tableData += "                                   Advice"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_ADVICE").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                           <tr>"
                    tableData += "                               <td>"
                    tableData += "                                   Follow up"
                    tableData += "                               </td>"
                    tableData += "                               <td>" & infertiledt.Rows(i).Item("IFC_FOLLOWUP").ToString() & "</td>"
                    tableData += "                           </tr>"
                    tableData += "                       </table>"
                    tableData += "                   </div>"
                    ' The finished summary is appended after this row's conditional sections,
                    ' completing its block before the next row starts.
                    strgdetail.AppendLine(tableData)
                Next
            End If
            ' [Details] is filled once with every row's markup. Without rows, the token becomes
            ' empty.
            sContent = sContent.Replace("[Details]", strgdetail.ToString())
            ' Clears the builder after its text has been copied into the template.
            strgdetail.Clear()
            strgdetail.Clear()

            ' Only this assignment publishes the report. Because it comes last in the Try block, a
            ' failure leaves PrintAreaDiv with whatever it held before.
            PrintAreaDiv.InnerHtml = sContent
        Catch ex As Exception
            ' The handler swallows the exception after logging, so the page still renders without
            ' the report instead of showing an error.
            Dim objGenFunc As New GenFunction
            ' The log entry records the method name from reflection, the exception message and the
            ' raw request URL, and passes the exception itself.
            objGenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub

End Class
