' Builds the printable investigation slip for an inpatient. An HTML template is read from the
' site's html folder, and its bracketed placeholders are filled with hospital, patient, doctor,
' admission, investigation, prescription and allergy markup. The finished markup is written into
' PrintAreaDiv. LoadIPInvestigations drives this flow from the IPNo, pt_no, PT_NO, DoCode, EntDate
' and Type request values and the hidFdte/hidTdte hidden date range. The range decides which
' investigations are fetched and what txtFrom and txtTo show, and Type decides which sections
' appear. The other functions are small markup helpers for converted RTF, line breaks, closing
' grouped tables and group headings.
Imports System.IO
Imports System.Linq
Imports System.Collections.Generic
Imports SautinSoft
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain


Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    'To convert RTF to Html
    Function ConvertRtfToText(ByVal input As String, Optional ByVal ChangeFont As Boolean = True, Optional ByVal ChangeFontSize As Boolean = True) As String
        Dim ReturnVal As String = String.Empty

        Dim Converter As New RtfToHtml.Converter
        ' One generator for the page, so fragments converted within the same tick still draw different numbers.
        Static r As New Random()
        ' The SautinSoft converter returns HTML whose inline styles the replacements below
        ' rewrite; each Replace acts on every occurrence in the whole output, text included.
        ReturnVal = Converter.ConvertString(input)

        'the code is added to remove extra margin from the print preview
        ReturnVal = ReturnVal.Replace("margin-left: 108pt;", "")
        ReturnVal = ReturnVal.Replace("margin-left: 144pt;", "")

        ' Each Replace builds its new name once, so every occurrence of st1 gets the same
        ' replacement and the names stay consistent with each other. For example, at 14:05:09.123
        ' with a draw of 4711, st1 becomes FST0205091234711, because hh is the 12-hour clock. The
        ' upper bound of Next is exclusive, so draws run from 1 to 29999.
        ReturnVal = ReturnVal.Replace("st1", ("FST" + Format(Now(), "hhmmssfff") + r.Next(1, 30000).ToString))
        ReturnVal = ReturnVal.Replace("st2", ("SND" + Format(Now(), "hhmmssfff") + r.Next(1, 30000).ToString))
        ReturnVal = ReturnVal.Replace("st3", ("TRD" + Format(Now(), "hhmmssfff") + r.Next(1, 30000).ToString))

        If (ChangeFont = True) Then
            ' Both capitalisations are listed because Replace is case-sensitive; any other
            ' spelling keeps its original font.
            ReturnVal = ReturnVal.Replace("font-family: Times New Roman;", "font-family: Arial;")
            ReturnVal = ReturnVal.Replace("font-family: TIMES NEW ROMAN;", "font-family: Arial;")

            'Some documents have font-family as Helvetica, so converting Helvetica to Arial
            ReturnVal = ReturnVal.Replace("font-family: Helvetica;", "font-family: Arial;")
        End If
        If (ChangeFontSize = True) Then
            ' Sizes shrink one step, and 12pt must be handled before 14pt: in the other order a
            ' 14pt run would become 12pt and then 10pt.
            ReturnVal = ReturnVal.Replace("font-size: 12pt;", "font-size: 10pt;")
            ReturnVal = ReturnVal.Replace("font-size: 14pt;", "font-size: 12pt;")
        End If

        Return ReturnVal

    End Function

    ''' <summary>
    ''' Returns the text with each line break written as a &lt;br /&gt;.
    ''' </summary>
    Public Function NL2BR(ByVal someText As String) As String
        ' CRLF is replaced first so a Windows line break yields one <br /> rather than two; lone
        ' CR or LF then yield one each, so a\r\nb\nc becomes a<br />b<br />c. A Nothing argument
        ' throws.
        Dim res As String = someText.Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
        Return res
    End Function

    ''' <summary>
    ''' Returns the markup that ends an open group table, but only when the caller's counter shows
    ''' rows were written. A nonzero NIXcnt yields &lt;/tbody&gt;&lt;/table&gt;&lt;br/&gt;, plus
    ''' &lt;/div&gt; when type is I, N or X, and resets the caller's variable to 0 through ByRef. A
    ''' zero count returns an empty string and leaves the counter alone.
    ''' </summary>
    Private Function NIXString(ByRef NIXcnt As Integer, Optional ByVal type As String = "") As String

        Dim NIXTypes As String() = {"I", "N", "X"}
        Dim closingTags As String = ""
        If NIXcnt <> 0 Then
            closingTags = "</tbody></table><br/>"
            NIXcnt = 0 ' re-initialize each NIX sub category
            If (type <> "" And NIXTypes.Contains(type)) Then
                closingTags += "</div>"

            End If

        End If

        Return closingTags
    End Function

    ''' <summary>
    ''' Produces the heading block for one entry. The group description div appears only when the
    ''' group key differs from the previous one, so consecutive entries of one group share a single
    ''' heading; the entry description and its date follow. dDate must be text CDate can parse in
    ''' the current culture, or an InvalidCastException is thrown; the parsed date and the
    ''' dd/MM/yyyy pattern go to GetDateString.
    ''' </summary>
    Private Function Categorize(ByVal prevGoup As String, ByVal newGoup As String, ByVal PGDesc As String, ByVal dDate As String, ByVal PDDesc As String) As String

        Dim GeneratedContent As String = ""

        Dim clsGenFn As New ClassDbFunctions

        'To Group the Multiple Problems saved under the same problem group master table
        If (prevGoup <> newGoup) Then
            GeneratedContent += "<div  >" + PGDesc + "</div><br/>"
        End If

        GeneratedContent += "<div >" + PDDesc + "</div><br/>"
        GeneratedContent += "<div class='ReportHeader'>" + clsGenFn.GetDateString(CDate(dDate), "dd/MM/yyyy") + "</div><br/>"

        Return GeneratedContent

    End Function

    ''' <summary>
    ''' Works through side effects on PrintAreaDiv, the labels, hidOpnKey and the date boxes, and
    ''' returns Nothing on every path. The range check runs before the Try, and an invalid range
    ''' returns before the template is loaded. Any exception inside the Try is logged with the
    ''' method name and request URL.
    ''' </summary>
    Private Function LoadIPInvestigations()

        Dim objIPInvestigation As New IPInvestigationBLL()
        Dim objGenFn As New GenFunction
        Dim dt As New DataTable()
        Dim strHtml As String = ""
        Dim Afromdate As DateTime
        Dim Atodate As DateTime

        Dim sb As StringBuilder
        Dim iCnt As Integer

        Dim GenFn As GenFunction

        Dim srConsult As System.IO.StreamReader
        Dim fiConsult As FileInfo
        Dim ConsultPath As String
        Dim PGDesc As String = ""
        Dim prevGoup As String = ""
        Dim newGoup As String = ""

        sb = New StringBuilder()
        sb.Append("")
        iCnt = 0

        GenFn = New GenFunction

        ' A range applies only when both hidden dates are present; otherwise Afromdate and Atodate
        ' keep DateTime.MinValue and nothing below reads them.
        If (hidFdte.Value <> "" AndAlso hidTdte.Value <> "") Then
            With objGenFn
                ' ConvertToDate is given the text, the variable to fill and the pattern, so the
                ' day is read before the month.
                .ConvertToDate(hidFdte.Value, Afromdate, "dd/MM/yyyy")
                .ConvertToDate(hidTdte.Value, Atodate, "dd/MM/yyyy")
            End With
            ' A start after the end stops the whole page build: the template is never loaded and
            ' the labels are not updated.
            If (Afromdate > Atodate) Then
                strHtml = strHtml.Replace("[Details]", "")
                Return Nothing
            Else
                lblInvestOn.InnerHtml = "from"
                lblInvgstTo.Visible = True
                lblInvgstTo.InnerHtml = "to"
                ' The range text comes from the page and is HTML-encoded before it goes into
                ' InnerHtml.
                lblFrom.InnerHtml = Server.HtmlEncode(hidFdte.Value)
                lblTo.InnerHtml = Server.HtmlEncode(hidTdte.Value)
            End If
        End If

        'Get the Doctor Degree Qualification 
        'Get the Doctor Name and Spaciality
        'Admit date and time


        Try
            spTitle.InnerText = "Doctor's Orders"

            ' The template path is built from the application root with a backslash separator, and
            ' IpInvestigationSlip.html is then read whole.
            ConsultPath = Server.MapPath("~") & "\html\"

            fiConsult = New System.IO.FileInfo(ConsultPath & "IpInvestigationSlip.html")
            srConsult = fiConsult.OpenText()
            ' Entities in the template are decoded before any replacement, so placeholders such as
            ' [DoctorName] and [Details] must appear literally after decoding.
            strHtml = Server.HtmlDecode(srConsult.ReadToEnd)
            srConsult.Close()

            ' Hospital and patient details go into the same template string before the doctor and
            ' admission values.
            Call GenFn.HospitalInformation(strHtml, "")
            Call PatientDetails(strHtml)

            Dim objCore As New Cylaza.Sysatro.CAS.Core.IPConsultDto()
            Dim objCon As New Cylaza.Sysatro.CAS.Domain.IPConsultBLL()
            Dim objCoreD As New Cylaza.Sysatro.CAS.Core.DoctorDto()
            Dim objBLLD As New Cylaza.Sysatro.CAS.Domain.DoctorBLL()


            Dim objCriteria As Cylaza.Sysatro.CAS.Core.Criteria = New Cylaza.Sysatro.CAS.Core.Criteria()


            Dim EntDate As Date
            ' Without an EntDate in the query string, EntDate keeps its default value; it is
            ' passed to GetIPConsultation either way.
            If Request("EntDate") <> "" Then
                objGenFn.ConvertToDate(Request("EntDate"), EntDate, "dd/MM/yyyy")
            End If

            '--------------getting admitdate--------------'
            Dim dtAdmit As New DataTable
            Dim AdmitDate As Date

            Dim EntryDate As Date = Date.Now

            Dim CurrentDate1 As Date

            Dim CurrentDateForIP As String
            ' The consultation returned here supplies OpnKey, which keys the investigation lookup
            ' and is kept in hidOpnKey, and IPOthrAdvice for the prescription section.
            objCore = objCon.GetIPConsultation(Request("IPNo"), Request("pt_no"), Request("DoCode"), EntryDate, "", "", EntDate)

            dtAdmit = objCon.Get_IPAdmissDetails(Request("IPNo"))

            objCriteria.Add("DoCode", "=", Request("DoCode"), "")
            hidOpnKey.Value = objCore.OpnKey

            ' The first doctor matching DoCode is used; when none matches, an empty DoctorDto is
            ' created so the replacements below still run.
            objCoreD = objBLLD.Retrieve(objCriteria).ElementAtOrDefault(0)
            If objCoreD Is Nothing Then objCoreD = New DoctorDto
            strHtml = strHtml.Replace("[DoctorName]", Server.HtmlEncode(objCoreD.DocName.ToString()))

            strHtml = strHtml.Replace("[DocQualification]", Server.HtmlEncode(objCoreD.DocQualification.ToString()))
            strHtml = strHtml.Replace("[Speciality]", Server.HtmlEncode(objCoreD.Speciality.ToString()))


            If Not dtAdmit Is Nothing Then
                If dtAdmit.Rows.Count > 0 Then
                    ' Only the first admission row counts. [AdmitDate] gets the date with a
                    ' 12-hour time and AM/PM. The from/to boxes show the chosen range, or the
                    ' admission day through today when no range is set.
                    CurrentDate1 = CDate(dtAdmit.Rows(0).Item("IPD_DATE"))
                    CurrentDateForIP = CurrentDate1.ToString("dd/MM/yyyy hh:mm:ss tt")
                    AdmitDate = CDate(dtAdmit.Rows(0).Item("IPD_DATE"))
                    strHtml = strHtml.Replace("[AdmitDate]", CurrentDateForIP)
                    If hidFdte.Value <> "" And hidTdte.Value <> "" Then
                        txtFrom.Value = Afromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                        txtTo.Value = Atodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        txtFrom.Value = AdmitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                        txtTo.Value = EntryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    End If

                End If
            End If

            dt.Clear()

            sb.AppendLine("<table class='TableData' style='width:100%;'>")


            'append IP
            Dim IPNo As String
            IPNo = Request("IPNo")


            ' With a range, the IP number and the raw dd/MM/yyyy strings narrow the query; without
            ' one, the omitted optional arguments leave only OpnKey and DoCode.
            If hidFdte.Value <> "" And hidTdte.Value <> "" Then
                dt = objIPInvestigation.LoadInvestigations(objCore.OpnKey, , IPNo, hidFdte.Value, hidTdte.Value, Request("DoCode"))
            Else
                dt = objIPInvestigation.LoadInvestigations(objCore.OpnKey, , , , , Request("DoCode"))
            End If


            Dim dtinvg As New DataTable

            Dim filterCondition As String = ""

            Dim sortOrder As String = ""

            Dim ObsCount As Integer = 0

            Dim prevProcName As String = ""

            Dim ObsItems As Integer = 0

            'If a patient has LAB,X-RAY AND EEG THEN SHOW HEADER LIKE BELOW
            '------------------------------------------------------------------
            '   LAB
            '  x-ray
            '  eeg
            '------------------------------------------------------------------

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

                ' Type chooses the rows. All keeps every row and shows the heading. Exactly 5
                ' keeps none, and 5 also switches on the prescription section below. Any other
                ' value is read as a comma list of type codes.
                If Request("Type") <> "All" Then

                    If Request("Type") <> "5" Then

                        Dim typeCodes As New List(Of String)
                        ' Each part is trimmed and parsed; parts that are not integers are dropped
                        ' and the rest are rewritten in invariant form, so "1, 3,abc" gives Type
                        ' in (1,3). Only digits reach the filter expression.
                        For Each typePart As String In Request("Type").Split(","c)
                            Dim typeCode As Integer
                            If Integer.TryParse(typePart.Trim(), typeCode) Then
                                typeCodes.Add(typeCode.ToString(System.Globalization.CultureInfo.InvariantCulture))
                            End If
                        Next
                        filterCondition = "Type in (" + String.Join(",", typeCodes) + ")"
                        ' The count is tested first, so the invalid expression Type in () never
                        ' reaches Select. With no matching rows, dtinvg stays an empty table and
                        ' the loops below produce nothing.
                        If typeCodes.Count > 0 AndAlso dt.Select(filterCondition, "ReqDate asc").Count > 0 Then
                            dtinvg = dt.Select(filterCondition, "ReqDate asc").CopyToDataTable()

                            strHtml = strHtml.Replace("[InvgstDetails]", "<td height='25' colspan='4' style='color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong>Investigation Details</strong></td>")
                        Else
                            strHtml = strHtml.Replace("[InvgstDetails]", "")
                        End If

                    Else
                        strHtml = strHtml.Replace("[InvgstDetails]", "")

                    End If

                Else

                    strHtml = strHtml.Replace("[InvgstDetails]", "<td height='25' colspan='4' style='color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong>Investigation Details</strong></td>")
                    filterCondition = ""

                    ' In All mode, rows are ordered by request date when a range is set and by
                    ' type otherwise; this order decides the order of the day headings below.
                    If hidFdte.Value <> "" And hidTdte.Value <> "" Then
                        sortOrder = "ReqDate asc"
                        dtinvg = dt.Select(filterCondition, sortOrder).CopyToDataTable()
                    Else
                        sortOrder = "Type asc"
                        dtinvg = dt.Select(filterCondition, sortOrder).CopyToDataTable()
                    End If


                End If


                ' Null Type and PROCNAME values are replaced so the comparisons and headings below
                ' never meet DBNull; rows without a procedure name are grouped under OTHERS.
                For Each row In dtinvg.Rows

                    If IsDBNull(row("Type")) Then
                        row("Type") = "0"
                    End If

                    If IsDBNull(row("PROCNAME")) Then
                        row("PROCNAME") = "OTHERS"
                    End If

                Next

                If Not dtinvg Is Nothing Then

                    If dtinvg.Rows.Count > 0 Then

                        Dim dtDateDarta As New DataTable()
                        dtDateDarta.Columns.Add("IPDate", System.Type.GetType("System.String"))

                        ' Collects each row's request day as dd/MM/yyyy text. ReqDate is parsed in
                        ' the dd/MM/yyyy hh:mm:ss tt pattern, and the time part is dropped here.
                        For i As Integer = 0 To dtinvg.Rows.Count - 1
                            Dim drow As DataRow = dtinvg.NewRow()
                            Dim drowNew As DataRow = dtDateDarta.NewRow()
                            Dim IPDate As Date
                            Dim Date1 As String
                            objGenFn.ConvertToDate(dtinvg.Rows(i)("ReqDate"), IPDate, "dd/MM/yyyy hh:mm:ss tt")
                            Date1 = IPDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                            If dtDateDarta.Columns("IPDate").ToString().Contains(Date1) Then
                                Continue For
                            End If

                            drowNew("IPDate") = IPDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                            dtDateDarta.Rows.Add(drowNew)
                        Next
                        Dim dtGroupByDate As New DataTable()

                        ' ToTable with distinct set collapses repeated days, so each day is listed
                        ' once, in the order its first row appears in dtinvg.
                        dtGroupByDate = dtDateDarta.DefaultView.ToTable(True, "IPDate")


                        ' One pass per day: a red date row, then every row of dtinvg is visited,
                        ' and only rows on that day produce output.
                        For Each rowGrouped2 In dtGroupByDate.Rows

                            Dim dReqDate2 As DateTime

                            objGenFn.ConvertToDate(rowGrouped2("IPDate"), dReqDate2, "dd/MM/yyyy")
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData' style='font-weight: bold; color :red;'>" + dReqDate2.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</td>")
                            sb.AppendLine("</tr>")
                            ObsCount = 0
                            prevProcName = ""
                            ' The table is re-sorted by PROCNAME before each pass so rows of one
                            ' procedure sit together. ObsCount is incremented for every visited
                            ' row whatever its day, so it always equals the current row's index.
                            ' That lets Rows(ObsCount - 1) mean the previous row in this sorted
                            ' order.
                            Dim sortedDtView As New DataView(dtinvg)
                            sortedDtView.Sort = "PROCNAME"
                            dtinvg = sortedDtView.ToTable()

                            For Each rowGrouped In dtinvg.Rows
                                Dim dReqDate As DateTime

                                objGenFn.ConvertToDate(rowGrouped("ReqDate"), dReqDate, "dd/MM/yyyy hh:mm:ss tt")

                                If dReqDate2.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) = dReqDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) Then


                                    ' The table's first row prints its procedure name as a
                                    ' heading; the first distinct name in DefaultView is that
                                    ' row's own name.
                                    If ObsCount = 0 Then
                                        If Not IsDBNull(dtinvg.DefaultView.ToTable("", True, "PROCNAME").Rows(0).Item("PROCNAME")) Then
                                            prevProcName = dtinvg.DefaultView.ToTable("", True, "PROCNAME").Rows(0).Item("PROCNAME")
                                        Else
                                            prevProcName = "OTHERS"
                                        End If
                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td class='TableData' style='font-weight: bold;padding-left:42px'>" + Server.HtmlEncode(prevProcName) + "</td>")
                                        sb.AppendLine("</tr>")
                                    Else

                                        If ObsCount > 0 Then
                                            ' A new procedure heading is printed only when Type
                                            ' changes from the previous row; the same Type skips
                                            ' straight to the item output. Rows(ObsCount) is the
                                            ' current row, and ObsItems restarts so numbering
                                            ' begins again under the new heading.
                                            If dtinvg.Rows.Item(ObsCount - 1)("Type") = rowGrouped("Type") Then
                                                GoTo JUMP0
                                            Else
                                                If Not IsDBNull(dtinvg.Rows.Item(ObsCount)("PROCNAME")) Then
                                                    prevProcName = dtinvg.Rows.Item(ObsCount)("PROCNAME")
                                                Else
                                                    prevProcName = "OTHERS"
                                                End If
                                                sb.AppendLine("<tr>")
                                                ObsItems = 0
                                                sb.AppendLine("<td class='TableData' style='font-weight: bold; padding-left:42px;'>" + Server.HtmlEncode(prevProcName) + "</td>")
                                                sb.AppendLine("</tr>")
                                            End If

                                        End If
                                    End If
JUMP0:
                                    ' Rows with exactly the same ReqDate form one order: they
                                    ' continue the previous numbering and get a time row only if
                                    ' Type changed. A new timestamp prints its time and restarts
                                    ' at 1. For example, with sorted rows LAB type 1 at 10:00, LAB
                                    ' type 1 at 10:00 and X-RAY type 2 at 11:00 on one day, the
                                    ' output is the LAB heading, 10:00, item 1, item 2, then the
                                    ' X-RAY heading, 11:00, item 1.
                                    If ObsCount > 0 AndAlso dtinvg.Rows.Item(ObsCount - 1)("ReqDate") = rowGrouped("ReqDate") Then
                                        If dtinvg.Rows.Item(ObsCount - 1)("Type") <> rowGrouped("Type") Then
                                            sb.AppendLine("<tr>")
                                            ' Times are formatted with the thread culture for
                                            ' hh:mm:ss tt, while the dates above use the invariant
                                            ' culture.
                                            sb.AppendLine("<td class='TableData' style='font-weight: bold; color :rgb(196, 192, 101);'>" + dReqDate.ToString("hh:mm:ss tt") + " </td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                        sb.AppendLine("<tr>")
                                        ObsItems = ObsItems + 1
                                        sb.AppendLine("<td class='TableData' style='width:50px;align:right; padding-left:67px;'>" & ObsItems & " </td>")
                                        sb.AppendLine("<td class='TableData'>" + Server.HtmlEncode(rowGrouped("Description").ToString()) + " </td>")
                                        sb.AppendLine("</tr>")
                                    Else
                                        ' prevProcName is still empty only when this day's first
                                        ' row skipped the heading because its Type matched the
                                        ' previous row from another day, so the heading is written
                                        ' here instead.
                                        If prevProcName = "" Then
                                            If Not IsDBNull(rowGrouped("PROCNAME")) Then
                                                prevProcName = rowGrouped("PROCNAME")
                                            Else
                                                prevProcName = "OTHERS"
                                            End If

                                            sb.AppendLine("<tr>")
                                            sb.AppendLine("<td class='TableData' style='font-weight: bold;padding-left:42px'>" + Server.HtmlEncode(prevProcName) + "</td>")
                                            sb.AppendLine("</tr>")
                                        End If
                                        sb.AppendLine("<tr>")
                                        ObsItems = 1
                                        sb.AppendLine("<td class='TableData' style='font-weight: bold; color :rgb(196, 192, 101);'>" + dReqDate.ToString("hh:mm:ss tt") + " </td>")
                                        sb.AppendLine("</tr>")

                                        sb.AppendLine("<tr>")
                                        sb.AppendLine("<td class='TableData' style='width:50px;align:right; padding-left:67px;'>" & ObsItems & " </td>")
                                        sb.AppendLine("<td class='TableData'>" + Server.HtmlEncode(rowGrouped("Description").ToString()) + " </td>")
                                        sb.AppendLine("</tr>")
                                    End If
                                End If
                                ObsCount = ObsCount + 1
                            Next


                        Next

                    End If


                End If

            Else
                strHtml = strHtml.Replace("[InvgstDetails]", "")

            End If


            sb.AppendLine("</table>")

            ' The investigation table, possibly just an empty table element, replaces [Details].
            strHtml = strHtml.Replace("[Details]", sb.ToString())

            'load prescriptions

            If Request("Type") = "All" OrElse (Request("Type") IsNot Nothing AndAlso Request("Type").Split(","c).Any(Function(p) p.Trim() = "5")) Then
                Dim sbAdvices As StringBuilder
                ' Receives the same hidden range, which may be empty strings.
                Dim objIPPrescr = LoadIPPrescriptions(hidFdte.Value, hidTdte.Value)
                sbAdvices = New StringBuilder()
                If Not String.IsNullOrEmpty(objCore.IPOthrAdvice.Trim()) Then
                    sbAdvices.AppendLine(" <table class='TableData' style='width:100%;'>")
                    sbAdvices.AppendLine("    <tr>")
                    sbAdvices.AppendLine("   <td colspan='2'><b>Other Advices</b></td>")
                    sbAdvices.AppendLine("   </tr>")
                    sbAdvices.AppendLine("    <tr>")
                    ' The advice text is encoded before line breaks become <br />, so those tags
                    ' stay markup while any markup in the text is shown as text. CRLF goes first
                    ' for the same reason as in NL2BR.
                    sbAdvices.AppendLine("   <td colspan='2' style=' white-space: pre-wrap;word-wrap: break-word;' >" + Server.HtmlEncode(objCore.IPOthrAdvice.ToString()).Replace(ControlChars.CrLf, "<br />").Replace(ControlChars.Cr, "<br />").Replace(ControlChars.Lf, "<br />") + "</td>")
                    sbAdvices.AppendLine("   </tr>")
                    sbAdvices.AppendLine("   </table>")
                End If
                strHtml = strHtml.Replace("[PrescHeading]", "Prescription Details")
                strHtml = strHtml.Replace("[PrescDetails]", objIPPrescr.ToString() + sbAdvices.ToString())
            Else
                strHtml = strHtml.Replace("[PrescHeading]", String.Empty)
                strHtml = strHtml.Replace("[PrescDetails]", String.Empty)
            End If

            Dim objAllergiesBLL As Cylaza.Sysatro.CAS.Domain.AllergiesBLL = New Cylaza.Sysatro.CAS.Domain.AllergiesBLL()
            Dim dtOtherAllergies As New DataTable()

            ' The builder is emptied and reused for the allergy section.
            sb.Clear()
            sb.Append("")

            ' The call with D feeds the Allergic to list and the one with X the Other Allergies
            ' list; each list and its table are written only when it has rows.
            dt = objAllergiesBLL.RetrieveAsDt(Request("PT_NO"), 50, "D")

            dtOtherAllergies = objAllergiesBLL.RetrieveAsDt(Request("PT_NO"), 50, "X")

            If (dt.Rows.Count > 0) Then
                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
            End If
            Dim j As Integer = 1

            If (dt.Rows.Count > 0) Then
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td  style='color: #000; background-color: #DDDDDD; height: 25px; margin-bottom: 5px;font-weight: bold;'>Allergic to</td>")
                sb.AppendLine("   </tr>")
            End If
            For Each rowAllergy In dt.Rows
                sb.AppendLine("    <tr>")
                ' Entries are numbered from 1, and the text is proper-cased before encoding. The
                ' medicine item is added in parentheses only when it is not null, giving Name
                ' (Item).
                sb.AppendLine("   <td>" + j.ToString() + ". " + Server.HtmlEncode(StrConv(rowAllergy("GenericName") & IIf(IsDBNull(rowAllergy("MedicineItem")), "", " (" & rowAllergy("MedicineItem") & ") "), VbStrConv.ProperCase)) + "</td>")
                sb.AppendLine("   </tr>")
                j = j + 1
            Next
            If dt.Rows.Count > 0 Then
                sb.AppendLine(" </table>")
            End If

            If dtOtherAllergies.Rows.Count > 0 Then

                sb.AppendLine(" <table class='TableData' style='width:100%;'>")
            End If

            j = 1
            If dtOtherAllergies.Rows.Count > 0 Then
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td  class='PrintSubTitle'>Other Allergies</td>")
                sb.AppendLine("   </tr>")
            End If

            For Each rowAllergy In dtOtherAllergies.Rows
                sb.AppendLine("    <tr>")
                sb.AppendLine("   <td>" + j.ToString & ". " + Server.HtmlEncode(StrConv(rowAllergy("ALGYTYPE") & " (" & rowAllergy("OtherAllergy") & ") ", VbStrConv.ProperCase)) + "</td>")
                sb.AppendLine("   </tr>")
                j = j + 1
            Next
            If (dtOtherAllergies.Rows.Count > 0) Then
                sb.AppendLine(" </table>")
            End If

            strHtml = strHtml.Replace("[Allergies]", sb.ToString())
            ' This is the last step, so a failure anywhere above leaves the print area untouched
            ' by this method.
            PrintAreaDiv.InnerHtml = strHtml
        Catch ex As Exception
            ' Failures are logged rather than shown, and the method then falls through to return
            ' Nothing.
            GenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try


        Return Nothing
    End Function


End Class
