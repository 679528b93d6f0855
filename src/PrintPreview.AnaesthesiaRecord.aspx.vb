Option Explicit On
Imports System.Data

Imports Datamate.Mediware.CAS.Core
Imports System.Web.UI.WebControls

Imports System.Web.UI
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.HttpContext

Imports Datamate.Mediware.PdfGenerator

Imports System.Drawing.Color
Imports System.Configuration.ConfigurationManager

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


    ''' <summary>
    ''' Builds the anaesthesia record print by filling AnasthesiaRecord.htm with hospital, patient,
    ''' doctor and record fields. Only when the record exists does it add the monitoring grid and
    ''' the surgeon, anaesthesiologist, anaesthesia, airway, procedure, IV and regional sections. It
    ''' then adds a vitals table and a blood-pressure chart from out-patient or in-patient readings,
    ''' sets PrintAreaDiv, and with the PDFFORMAT marker also sends a PDF. dt is reassigned for each
    ''' query, so each section reads only the table fetched just before it.
    ''' </summary>
    Private Sub LoadAnasthesiaRecord()
        Dim ObjAnotesBll As New Cylaza.Sysatro.CAS.Domain.OperationNotesBLL
        Dim dtVitals As New DataTable
        Dim CheckHTML As String = ""

        Dim ObjInputFile As System.IO.FileInfo
        Dim ObjReader As System.IO.StreamReader
        Dim ObjWriter As StringWriter
        Dim TestRec As String = ""
        Dim CategoryDesc As String = ""
        Dim WardDesc As String = ""
        Dim RoomDesc As String = ""
        Dim BedDesc As String = ""
        Dim sb As New StringBuilder
        Dim ObjGenFun As New GenFunction
        sb.Append("")
        ' ivno is the running serial number shared by the airway, IV and regional tables.
        Dim ivno As Integer = 0
        Dim PDFFlag As String = "N"
        Dim dtDetail As New DataTable
        Dim dt As New DataTable
        ' hset starts as a blank HospitalSettingsDto and is filled by GetHospitalSettings. The
        ' in-patient temperature row reads its DefaultUnitOfTemp.
        Dim hset As New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
        Try
            Dim strFolderPath As String = Server.MapPath("~") & "\html\"
            ObjInputFile = New FileInfo(strFolderPath & "AnasthesiaRecord.htm")

            ObjReader = ObjInputFile.OpenText
            ' The template is decoded before substitution, so entities written in the file become
            ' characters while the values inserted later stay encoded.
            CheckHTML = Server.HtmlDecode(ObjReader.ReadToEnd())
            ObjReader.Close()

            ObjGenFun.HospitalInformation(CheckHTML, "")
            PatientDetails(CheckHTML)
            ' The PDF step is enabled only when PDFFORMAT appears after the first character of the
            ' template, because IndexOf gives 0 for a match at the start and -1 for none.
            If CheckHTML.IndexOf("PDFFORMAT") > 0 Then
                PDFFlag = "Y"
            End If
            Dim DocObj As New Cylaza.Sysatro.CAS.Core.DoctorDto
            Dim DocBll As New Cylaza.Sysatro.CAS.Domain.DoctorBLL
            Dim IPConsultBLL As New Cylaza.Sysatro.CAS.Domain.IPConsultBLL
            Dim RetrieveDoctor As New Cylaza.Sysatro.CAS.Core.Criteria

            Dim SetBLL As New Cylaza.Sysatro.CAS.Domain.SettingsBLL
            Dim DocSet As New Cylaza.Sysatro.CAS.Core.DoctorSettingsDto

            hset = SetBLL.GetHospitalSettings()
            ' The doctor settings and the doctor are both found by the DoCode query-string value.
            DocSet = SetBLL.GetDoctorSettings(Request("DoCode"))
            RetrieveDoctor.Add("DoCode", "=", Request("DoCode"), "")
            ' ElementAtOrDefault(0) gives Nothing when no doctor matches the code. A new DoctorDto
            ' then takes its place, so the three doctor placeholders are still replaced.
            DocObj = DocBll.Retrieve(RetrieveDoctor).ElementAtOrDefault(0)
            If DocObj Is Nothing Then DocObj = New DoctorDto
            CheckHTML = CheckHTML.Replace("[DoctorName]", HttpUtility.HtmlEncode(DocObj.DocName.ToString()))
            CheckHTML = CheckHTML.Replace("[DocQualification]", HttpUtility.HtmlEncode(DocObj.DocQualification.ToString()))
            CheckHTML = CheckHTML.Replace("[Speciality]", HttpUtility.HtmlEncode(DocObj.Speciality.ToString()))
            CheckHTML = CheckHTML.Replace("[capVisitDate]", "Date")
            ' An empty consult type or OPD number clears its placeholder instead of leaving the
            ' bracketed token on the print.
            If DocSet.DrConsultType <> "" Then
                CheckHTML = CheckHTML.Replace("[ConsultType]", HttpUtility.HtmlEncode(DocSet.DrConsultType))
            Else
                CheckHTML = CheckHTML.Replace("[ConsultType]", "")
            End If
            If DocSet.DirectOPDNumber <> "" Then
                CheckHTML = CheckHTML.Replace("[OPDNumber]", HttpUtility.HtmlEncode(DocSet.DirectOPDNumber))
            Else
                CheckHTML = CheckHTML.Replace("[OPDNumber]", "")
            End If
            ObjWriter = New StringWriter
            Dim objHtmlWrite As New System.Web.UI.HtmlTextWriter(ObjWriter)
            dt.Clear()
            ' The record is fetched with five query-string values: pt_no, AnCode, DoCode, IPNO and
            ' VisitNo.
            dt = ObjAnotesBll.GetAnaesthesiaRecord(Request("pt_no"),
                                                   Request("AnCode"),
                                                    Request("DoCode"),
                                                    Request("IPNO"),
                                                    Request("VisitNo"))


            ' Every section up to [Regional] depends on this record. Without a row, their
            ' placeholders stay in the page as literal tokens, while [Vitals] further down is
            ' still filled.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Appending "" turns a DBNull into an empty string before encoding, so a null
                ' field prints blank instead of failing.
                CheckHTML = CheckHTML.Replace("[ORNO]", HttpUtility.HtmlEncode(dt.Rows(0)("THC_DESC") & ""))
                CheckHTML = CheckHTML.Replace("[NPOSTATUS]", HttpUtility.HtmlEncode(dt.Rows(0)("NPOSTATUS") & ""))
                CheckHTML = CheckHTML.Replace("[PHSTATUS]", HttpUtility.HtmlEncode(dt.Rows(0)("PHSTATUS") & ""))

                ' [AN_DATE] is replaced only when the date is present; a null date leaves the
                ' token in the output. The time prints with seconds and AM/PM.
                If Not IsDBNull(dt.Rows(0)("AN_DATE")) Then
                    CheckHTML = CheckHTML.Replace("[AN_DATE]", ObjGenFun.GetDateString(dt.Rows(0)("AN_DATE"), "dd/MM/yyyy hh:mm:ss tt"))
                End If
                ' These long-text fields escape only < and >, so ampersands and quotes are written
                ' as stored, unlike the HtmlEncode fields around them. ToString of a DBNull gives
                ' an empty string.
                CheckHTML = CheckHTML.Replace("[LARYNGOSCOPY]", dt.Rows(0)("LARYNGOSCOPY").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "")
                CheckHTML = CheckHTML.Replace("[AIRWAY_PACK]", dt.Rows(0)("AIRWAY_PACK").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "")
                CheckHTML = CheckHTML.Replace("[REGIONAL_DETAILS]", dt.Rows(0)("REGIONAL_DETAILS").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "")

                ' Blood loss, the two durations and their units are single values, encoded after
                ' DBNull is turned into "".
                CheckHTML = CheckHTML.Replace("[BLOODLOSS]", HttpUtility.HtmlEncode(dt.Rows(0)("BLOODLOSS") & ""))
                CheckHTML = CheckHTML.Replace("[DURSURGERY]", HttpUtility.HtmlEncode(dt.Rows(0)("DURSURGERY") & ""))
                CheckHTML = CheckHTML.Replace("[DURANAESTHASIA]", HttpUtility.HtmlEncode(dt.Rows(0)("DURANAESTHASIA") & ""))

                CheckHTML = CheckHTML.Replace("[SPECIALINSTRUCT]", dt.Rows(0)("SPECIALINSTRUCT").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "")
                CheckHTML = CheckHTML.Replace("[INTRAOP_INVEST]", dt.Rows(0)("INTRAOP_INVEST").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "")
                CheckHTML = CheckHTML.Replace("[INTRAOP_COURSE]", dt.Rows(0)("INTRAOP_COURSE").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "")
                CheckHTML = CheckHTML.Replace("[DURSURGERY_UNIT]", HttpUtility.HtmlEncode(dt.Rows(0)("DURSURGERY_UNIT") & ""))
                CheckHTML = CheckHTML.Replace("[DURANAESTHASIA_UNIT]", HttpUtility.HtmlEncode(dt.Rows(0)("DURANAESTHASIA_UNIT") & ""))
                CheckHTML = CheckHTML.Replace("[BLOOD_UNIT]", HttpUtility.HtmlEncode(dt.Rows(0)("BLOOD_UNIT") & ""))
                CheckHTML = CheckHTML.Replace("[AN_MEDICINE]", dt.Rows(0)("AN_MEDICINE").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "")

                ' AnCode is read with Val, so a missing or non-numeric code becomes 0. This
                ' assignment replaces dt, so the record row cannot be read after this point.
                dt = ObjAnotesBll.GetAnasthesiaMonitoring(Val(Request("AnCode")), 0)
                If (dt.Rows.Count > 0) Then

                    ' The rows are copied into a new table sorted by AMD_TIMEFROM so every row
                    ' loop below runs in time order. The count check above matters because
                    ' CopyToDataTable throws on an empty row set.
                    dt = dt.Select("", "AMD_TIMEFROM").CopyToDataTable()
                    Dim str As New System.Text.StringBuilder

                    ' The first grid lists only the time slots that have a medication. Its header
                    ' loop and cell loop use the same filter and order, so each medication sits
                    ' under its own slot. For example, four slots with medication in two of them
                    ' give a two-column grid.
                    str.AppendLine("<table class='ClsMonitoring' style='width:100%;' cellspacing='0' cellpadding='0'>")
                    str.AppendLine("<tr>")
                    str.AppendLine("<th class='TableHead' align='left' style='width:2%;' ></th>")
                    For Each dr As DataRow In dt.Select("AMC_MEDICATION is not null", "AMD_TIMEFROM")
                        ' Each header shows the slot as "from to to", both times in 12-hour form
                        ' with seconds and AM/PM.
                        str.AppendLine("<th class='TableHead' align='left' style='width:5%;' >" & ObjGenFun.GetDateString(dr("AMD_TIMEFROM"), "hh:mm:ss tt") & " to " & ObjGenFun.GetDateString(dr("AMD_TIMETO"), "hh:mm:ss tt") & "</th>")
                    Next
                    str.AppendLine("</tr>")

                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>Medication</td>")
                    For Each dr As DataRow In dt.Select("AMC_MEDICATION is not null", "AMD_TIMEFROM")
                        str.AppendLine("<td align='left' style='width:5%;' >" & HttpUtility.HtmlEncode(dr("AMC_MEDICATION") & "") & "</td>")
                    Next
                    str.AppendLine("</tr>")
                    str.AppendLine("</table>")

                    ' The second grid has one column for every monitoring row, using the same
                    ' time-range header.
                    str.AppendLine("<table class='ClsMonitoring' style='width:100%;' cellspacing='0' cellpadding='0'>")
                    str.AppendLine("<tr>")
                    str.AppendLine("<th class='TableHead' align='left' style='width:2%;' ></th>")
                    For Each dr As DataRow In dt.Rows
                        str.AppendLine("<th class='TableHead' align='left' style='width:5%;' >" & ObjGenFun.GetDateString(dr("AMD_TIMEFROM"), "hh:mm:ss tt") & " to " & ObjGenFun.GetDateString(dr("AMD_TIMETO"), "hh:mm:ss tt") & "</th>")
                    Next
                    str.AppendLine("</tr>")

                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>INCISION</td>")
                    For Each dr As DataRow In dt.Rows
                        ' A check mark is shown only when the flag equals "Y". A null (made "" by
                        ' the concatenation) or any other value leaves the cell empty; the same
                        ' rule applies to closure, ECG, NIBP, arterial BP, pulse and PNS.
                        str.AppendLine("<td align='left' style='width:5%;' >" & IIf(dr("AMC_INCISION") & "" = "Y", "<p>&#10004;</p>", "") & "</td>")
                    Next
                    str.AppendLine("</tr>")

                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>CLOSURE</td>")
                    For Each dr As DataRow In dt.Rows
                        str.AppendLine("<td align='left' style='width:5%;' >" & IIf(dr("AMC_CLOSURE") & "" = "Y", "<p>&#10004;</p>", "") & "</td>")
                    Next
                    str.AppendLine("</tr>")

                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>ECG</td>")
                    For Each dr As DataRow In dt.Rows
                        str.AppendLine("<td align='left' style='width:5%;' >" & IIf(dr("AMC_ECG") & "" = "Y", "<p>&#10004;</p>", "") & "</td>")
                    Next
                    str.AppendLine("</tr>")

                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>NIBP</td>")
                    For Each dr As DataRow In dt.Rows
                        str.AppendLine("<td align='left' style='width:5%;' >" & IIf(dr("AMC_NIBP") & "" = "Y", "<p>&#10004;</p>", "") & "</td>")
                    Next
                    str.AppendLine("</tr>")


                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>ART BP</td>")
                    For Each dr As DataRow In dt.Rows
                        str.AppendLine("<td align='left' style='width:5%;' >" & IIf(dr("AMC_ARTBP") & "" = "Y", "<p>&#10004;</p>", "") & "</td>")
                    Next
                    str.AppendLine("</tr>")

                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>PULSE</td>")
                    For Each dr As DataRow In dt.Rows
                        str.AppendLine("<td align='left' style='width:5%;' >" & IIf(dr("AMC_PULSE") & "" = "Y", "<p>&#10004;</p>", "") & "</td>")
                    Next
                    str.AppendLine("</tr>")

                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>PNS</td>")
                    For Each dr As DataRow In dt.Rows
                        str.AppendLine("<td align='left' style='width:5%;' >" & IIf(dr("AMC_PNS") & "" = "Y", "<p>&#10004;</p>", "") & "</td>")
                    Next
                    str.AppendLine("</tr>")

                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>Ventilator</td>")
                    For Each dr As DataRow In dt.Rows
                        ' Ventilator, tidal volume, frequency, fluids, urine output and tourniquet
                        ' are free values and print as encoded text.
                        str.AppendLine("<td align='left' style='width:5%;' >" & HttpUtility.HtmlEncode(dr("AMC_Ventilator") & "") & "</td>")
                    Next
                    str.AppendLine("</tr>")

                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>Tidal Volume</td>")
                    For Each dr As DataRow In dt.Rows
                        str.AppendLine("<td align='left' style='width:5%;' >" & HttpUtility.HtmlEncode(dr("AMC_TidalVolume") & "") & "</td>")
                    Next
                    str.AppendLine("</tr>")

                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>Frequency</td>")
                    For Each dr As DataRow In dt.Rows
                        str.AppendLine("<td  align='left' style='width:5%;' >" & HttpUtility.HtmlEncode(dr("AMC_Frequency") & "") & "</td>")
                    Next
                    str.AppendLine("</tr>")

                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>Position</td>")
                    For Each dr As DataRow In dt.Rows
                        ' The position row shows the description in PO_DESC.
                        str.AppendLine("<td  align='left' style='width:5%;' >" & HttpUtility.HtmlEncode(dr("PO_DESC") & "") & "</td>")
                    Next
                    str.AppendLine("</tr>")

                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>Fluids</td>")
                    For Each dr As DataRow In dt.Rows
                        str.AppendLine("<td  align='left' style='width:5%;' >" & HttpUtility.HtmlEncode(dr("AMC_Fluids") & "") & "</td>")
                    Next
                    str.AppendLine("</tr>")

                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>Urine Output</td>")
                    For Each dr As DataRow In dt.Rows
                        str.AppendLine("<td align='left' style='width:5%;' >" & HttpUtility.HtmlEncode(dr("AMN_URINE") & "") & "</td>")
                    Next
                    str.AppendLine("</tr>")

                    str.AppendLine("<tr>")
                    str.AppendLine("<td class='TableData' style='vertical-align: top;'>Torniquet</td>")
                    For Each dr As DataRow In dt.Rows
                        str.AppendLine("<td align='left' style='width:5%;' >" & HttpUtility.HtmlEncode(dr("AMC_Torniquet") & "") & "</td>")
                    Next
                    str.AppendLine("</tr>")
                    str.AppendLine("</table>")

                    ' Both grids go into [MONITORING] together. When there are no monitoring rows,
                    ' the token is cleared.
                    CheckHTML = CheckHTML.Replace("[MONITORING]", str.ToString)
                Else
                    CheckHTML = CheckHTML.Replace("[MONITORING]", "")
                End If
                ' Clear and Reset empty the monitoring table before dt is pointed at the next
                ' query result.
                dt.Clear()
                dt.Reset()
                ' Each GetAnaesthesiaRecordDetails call takes a two-letter section code and the
                ' numeric AnCode. SU rows give the surgeon names, joined by commas with no space,
                ' so two rows X and Y print as "X,Y".
                dt = ObjAnotesBll.GetAnaesthesiaRecordDetails("SU", Val(Request("AnCode")))
                If dt.Rows.Count > 0 Then
                    Dim DocName As String = ""
                    For Each dr1 As DataRow In dt.Rows
                        ' A comma is written before every name except the first, so the list never
                        ' starts or ends with a separator.
                        If DocName <> "" Then
                            DocName &= ","
                        End If
                        DocName &= HttpUtility.HtmlEncode(dr1("DOC_NAME") & "")
                    Next
                    CheckHTML = CheckHTML.Replace("[SURGEON]", DocName)
                Else
                    CheckHTML = CheckHTML.Replace("[SURGEON]", "")
                End If
                ' AS rows supply the anaesthesiologists' names, joined the same way.
                dt = ObjAnotesBll.GetAnaesthesiaRecordDetails("AS", Val(Request("AnCode")))
                If dt.Rows.Count > 0 Then
                    Dim DocName As String = ""
                    For Each dr1 As DataRow In dt.Rows
                        If DocName <> "" Then
                            DocName &= ","
                        End If
                        DocName &= HttpUtility.HtmlEncode(dr1("DOC_NAME") & "")
                    Next
                    CheckHTML = CheckHTML.Replace("[ANAESTHESIOLOGIST]", DocName)
                Else
                    CheckHTML = CheckHTML.Replace("[ANAESTHESIOLOGIST]", "")
                End If

                ' AN rows supply the anaesthesia descriptions from AS_DESC, also comma-joined.
                dt = ObjAnotesBll.GetAnaesthesiaRecordDetails("AN", Val(Request("AnCode")))
                If dt.Rows.Count > 0 Then
                    Dim AsDesc As String = ""
                    For Each dr1 As DataRow In dt.Rows
                        If AsDesc <> "" Then
                            AsDesc &= ","
                        End If
                        AsDesc &= HttpUtility.HtmlEncode(dr1("AS_DESC") & "")
                    Next
                    CheckHTML = CheckHTML.Replace("[ANAESTHESIA]", AsDesc)
                Else
                    CheckHTML = CheckHTML.Replace("[ANAESTHESIA]", "")
                End If

                ' IM rows become the airway table, with a serial number, a description and a size.
                dt = ObjAnotesBll.GetAnaesthesiaRecordDetails("IM", Val(Request("AnCode")))
                If dt.Rows.Count > 0 Then
                    ' sb is reused by each table section, so it is cleared before building this
                    ' table.
                    sb.Clear()

                    sb.AppendLine("<table class='TableData' style='width:100%;' cellspacing='0' cellpadding='0'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<th class='TableHead' align='left' style='width:2%;' >Sl#</th>")
                    sb.AppendLine("<th class='TableHead' align='left' style='width:43%;' >Airway</th>")
                    sb.AppendLine("<th class='TableHead' align='left' style='width:40%;' >Size(C)</th>")
                    sb.AppendLine("</tr>")
                    For Each dr1 As DataRow In dt.Rows
                        ' ivno is still at its declared 0 here, so the airway rows are numbered 1,
                        ' 2, 3 and so on. The IV and regional tables reset it to 0 before
                        ' counting.
                        ivno = ivno + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' style='vertical-align: top;'>" & ivno & "</td>")
                        sb.AppendLine("<td class='TableData' style='white-space: pre-wrap;vertical-align: top;'>" & HttpUtility.HtmlEncode(dr1("Ai_DESC") & "") & " </td>")
                        sb.AppendLine("<td  class='TableData'>" & HttpUtility.HtmlEncode(dr1("Ai_SIZE") & "") & "</td>")
                        sb.AppendLine("</tr>")
                    Next
                    sb.AppendLine("</table>")
                    CheckHTML = CheckHTML.Replace("[Airway]", sb.ToString)
                Else
                    CheckHTML = CheckHTML.Replace("[Airway]", "")
                End If

                ' PR rows give the procedure descriptions from SRC_DESC, joined with commas.
                dt = ObjAnotesBll.GetAnaesthesiaRecordDetails("PR", Val(Request("AnCode")))
                If dt.Rows.Count > 0 Then
                    Dim PrDesc As String = ""
                    For Each dr1 As DataRow In dt.Rows
                        If PrDesc <> "" Then
                            PrDesc &= ","
                        End If
                        PrDesc &= HttpUtility.HtmlEncode(dr1("SRC_DESC") & "")
                    Next
                    CheckHTML = CheckHTML.Replace("[PROCEDURE]", PrDesc)
                Else
                    CheckHTML = CheckHTML.Replace("[PROCEDURE]", "")
                End If
                ' IV rows become a one-column numbered list of IV access and fluids.
                dt = ObjAnotesBll.GetAnaesthesiaRecordDetails("IV", Val(Request("AnCode")))
                If dt.Rows.Count > 0 Then
                    sb.Clear()

                    sb.AppendLine("<table class='TableData' style='width:100%;' cellspacing='0' cellpadding='0'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<th class='TableHead' align='left' style='width:2%;' >Sl#</th>")
                    sb.AppendLine("<th class='TableHead' align='left' style='width:43%;' >IV ACCESS & FLUIDS</th>")
                    sb.AppendLine("</tr>")
                    ivno = 0
                    For Each dr1 As DataRow In dt.Rows
                        ivno = ivno + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' style='vertical-align: top;'>" & ivno & "</td>")
                        sb.AppendLine("<td class='TableData' style='white-space: pre-wrap;vertical-align: top;'>" & HttpUtility.HtmlEncode(dr1("IV_DESC") & "") & " </td>")
                        sb.AppendLine("</tr>")
                    Next
                    sb.AppendLine("</table>")
                    CheckHTML = CheckHTML.Replace("[IVAccess]", sb.ToString)
                Else
                    CheckHTML = CheckHTML.Replace("[IVAccess]", "")
                End If
                ' RE rows become the regional table, pairing each technique with its medication.
                dt = ObjAnotesBll.GetAnaesthesiaRecordDetails("RE", Val(Request("AnCode")))
                If dt.Rows.Count > 0 Then
                    sb.Clear()

                    sb.AppendLine("<table class='TableData' style='width:100%;'  cellspacing='0' cellpadding='0'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<th class='TableHead' align='left' style='width:2%;' >Sl#</th>")
                    sb.AppendLine("<th class='TableHead' align='left' style='width:43%;' >TECHNIQUE</th>")
                    sb.AppendLine("<th class='TableHead' align='left' style='width:40%;' >MEDICATION</th>")
                    sb.AppendLine("</tr>")
                    ivno = 0
                    For Each dr1 As DataRow In dt.Rows
                        ivno = ivno + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData' style='vertical-align: top;'>" & ivno & "</td>")
                        sb.AppendLine("<td class='TableData' style='white-space: pre-wrap;vertical-align: top;'>" & HttpUtility.HtmlEncode(dr1("RE_DESCTECH") & "") & " </td>")
                        sb.AppendLine("<td class='TableData' style='white-space: pre-wrap;vertical-align: top;'>" & HttpUtility.HtmlEncode(dr1("RE_DESCMED") & "") & " </td>")
                        sb.AppendLine("</tr>")
                    Next
                    sb.AppendLine("</table>")
                    CheckHTML = CheckHTML.Replace("[Regional]", sb.ToString)
                Else
                    CheckHTML = CheckHTML.Replace("[Regional]", "")
                End If

            End If
            sb.Clear()

            Dim VitalSB As New StringBuilder
            ' OPIP "OP" or "O" selects the out-patient readings. Any other value, including a
            ' missing OPIP, takes the in-patient branch keyed by IPNO.
            If Request("OPIP") = "OP" Or Request("OPIP") = "O" Then
                Dim ObjVBBLL As New Cylaza.Sysatro.CAS.Domain.VitalsBLL
                Dim VisitDate As DateTime
                Dim isChartIntegerate As Boolean
                ObjGenFun.ConvertToDate(Request("VisitDate"), VisitDate, "dd/MM/yyyy")
                ' Fetches at most the ten latest readings of this patient, newest first. VisitNo
                ' limits them to that visit; a missing VisitNo becomes "" and matches every visit.
                dtVitals = ObjVBBLL.RetrieveByVisitDate(Request("pt_no"), 10, Nothing, Request("VisitNo"), "N")
                ' drv2 is the earliest reading with any non-zero vital. When every reading is
                ' zero, nothing is added and [Vitals] is replaced with an empty string.
                Dim drv2 As DataRow = dtVitals.Select("Temperature<>0 or Pulse<>0 or Respiration<>0 or SBP<>0 or HR<>0  or SPO2<>0 or CRT<>0", "ENT_DATE").FirstOrDefault

                If (dtVitals.Rows.Count > 0) Then
                    ' The readings are re-sorted oldest first, so the columns run left to right in
                    ' time.
                    dtVitals = dtVitals.Select("", "ENT_DATE").CopyToDataTable()
                    If Not drv2 Is Nothing Then
                        ' This opens a wrapper table and div. isChartIntegerate records that they
                        ' were opened, so the closing tags at the end are written only in that
                        ' case.
                        VitalSB.AppendLine("<table style='width:100%;'><tr><td><div id='divTPRChart' class='TSDashBoard SixtyPerW W98' >")
                        isChartIntegerate = True
                        Dim VitalType As String = String.Empty

                        If Not drv2 Is Nothing Then
                            VitalSB.AppendLine("<table class='ClsMonitoring' style='width:100%;' cellspacing='0' cellpadding='0'>")
                            VitalSB.AppendLine("<tr>")
                            VitalSB.AppendLine("<th class='TableHead' align='left' style='width:2%;' ></th>")
                            For Each dr1 As DataRow In dtVitals.Rows
                                VitalSB.AppendLine("<th class='TableHead' align='left' style='width:5%;' >" & ObjGenFun.GetDateString(dr1("ENT_DATE"), "hh:mm:ss tt") & "</th>")
                            Next
                            VitalSB.AppendLine("</tr>")

                            VitalSB.AppendLine("<tr>")
                            ' The unit label comes from UNIT_TEMP of the oldest reading, and that
                            ' one unit decides the conversion for every column.
                            VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>Temperature(<sup>o</sup>" & dtVitals.Rows(0)("UNIT_TEMP") & ")</td>")
                            For Each dr1 As DataRow In dtVitals.Rows
                                If dtVitals.Rows(0)("UNIT_TEMP") & "" = "F" Then
                                    ' With unit F, the stored value is converted as value × 9/5 +
                                    ' 32 and shown with two decimals, so 37 prints as 98.60. Val
                                    ' returns 0 for empty or non-numeric text, so such a reading
                                    ' prints as a blank cell.
                                    VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("Temperature") & "") = 0, "", FormatNumber(((dr1("Temperature") * 9 / 5) + 32), 2)) & "</td>")
                                Else
                                    VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("Temperature") & "") = 0, "", dr1("Temperature")) & "</td>")
                                End If

                            Next

                            VitalSB.AppendLine("</tr>")

                            VitalSB.AppendLine("<tr>")
                            VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>Pulse (/min)</td>")
                            For Each dr1 As DataRow In dtVitals.Rows
                                ' Pulse, respiration, HR, SPO2 and CRT follow one rule: a value
                                ' that reads as zero prints blank, anything else prints as stored.
                                VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("Pulse") & "") = 0, "", dr1("Pulse")) & "</td>")
                            Next
                            VitalSB.AppendLine("</tr>")

                            VitalSB.AppendLine("<tr>")
                            VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>Respiration (/min)</td>")
                            For Each dr1 As DataRow In dtVitals.Rows
                                VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("Respiration") & "") = 0, "", dr1("Respiration")) & "</td>")
                            Next
                            VitalSB.AppendLine("</tr>")

                            VitalSB.AppendLine("<tr>")
                            VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>BP  (mm Hg)</td>")
                            For Each dr1 As DataRow In dtVitals.Rows
                                ' The BP cell is SBP, then a slash when SBP is positive or DBP is
                                ' non-zero, then DBP. So 120 and 80 give "120/80", 0 and 80 give
                                ' "/80", and both zero give an empty cell.
                                VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("SBP") & "") = 0, "", dr1("SBP")) & IIf(Val(dr1("SBP") & "") > 0 Or Val(dr1("DBP") & ""), "/", "") & IIf(Val(dr1("DBP") & "") = 0, "", dr1("DBP")) & "</td>")
                            Next
                            VitalSB.AppendLine("</tr>")

                            VitalSB.AppendLine("<tr>")
                            VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>HR (/min)</td>")
                            For Each dr1 As DataRow In dtVitals.Rows
                                VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("HR") & "") = 0, "", dr1("HR")) & "</td>")
                            Next
                            VitalSB.AppendLine("</tr>")

                            VitalSB.AppendLine("<tr>")
                            VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>SPO<sub>2</sub> (%)</td>")
                            For Each dr1 As DataRow In dtVitals.Rows
                                VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("SPO2") & "") = 0, "", dr1("SPO2")) & "</td>")
                            Next
                            VitalSB.AppendLine("</tr>")

                            VitalSB.AppendLine("<tr>")
                            VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>CRT (sec)</td>")
                            For Each dr1 As DataRow In dtVitals.Rows
                                VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("CRT") & "") = 0, "", dr1("CRT")) & "</td>")
                            Next
                            VitalSB.AppendLine("</tr>")
                            VitalSB.AppendLine("</table>")
                            ' The chart div follows the table inside the wrapper and stays open
                            ' until the closing tags further down.
                            VitalSB.AppendLine("<div ID='divChart' style='width:70%;'>")
                        Else
                            VitalSB.AppendLine("<div ID='divChart' style='width:auto;'>")
                        End If

                        Dim strXMLstr As String = ""
                        Dim strCat As String = ""
                        Dim strFirstDataset As String = ""
                        Dim strSecondDataset As String = ""
                        Dim strChartParams As String = "useRoundEdges='1'  bgColor='FFFFFF,FFFFFF' showBorder='0'"
                        ' A chart is built only when some reading has a non-zero SBP or DBP.
                        ' Readings with both at zero are left out of the categories and both
                        ' datasets alike, so the nth SBP and DBP values fall under the nth label.
                        If (dtVitals.Select("SBP<>0 or DBP<>0", "ENT_DATE").Length > 0) Then
                            strXMLstr = "<graph caption='Blood pressure Charts' subcaption=''  xAxisName='Date' yAxisName='Values' showNames='1' showValues='0' decimalPrecision='0' formatNumberScale='0'  " & strChartParams & " >"
                            strFirstDataset = "<dataset seriesName='SBP'>"
                            strSecondDataset = "<dataset seriesName='DBP'>"
                            strXMLstr = strXMLstr & "<categories>"
                            For Each Drv1 As DataRow In dtVitals.Select("SBP<>0 or DBP<>0", "ENT_DATE")
                                ' Each category label is the reading time as day/month/two-digit
                                ' year with hours, minutes and AM/PM.
                                strXMLstr = strXMLstr & "<category Label='" & ObjGenFun.GetDateString(Drv1("ENT_DATE"), "dd/MM/yy hh:mm tt") & "'/>"
                                strFirstDataset = strFirstDataset & "<set value='" & Drv1("SBP") & "' /> "
                                strSecondDataset = strSecondDataset & "<set value='" & Drv1("DBP") & "' /> "
                            Next
                            strXMLstr = strXMLstr & "</categories>"
                            strFirstDataset = strFirstDataset & "</dataset>"
                            strSecondDataset = strSecondDataset & "</dataset>"
                            strXMLstr = strXMLstr & strFirstDataset & strSecondDataset & "</graph>"
                            ' GetChart is given the chart type MSLine, the size, the target div id
                            ' and the chart XML, and its returned markup is appended after the
                            ' div.
                            VitalSB.AppendLine(GetChart("MSLine", "100%", "250px", "divChart", strXMLstr))
                        End If
                    End If
                End If
                If isChartIntegerate = True Then
                    ' These lines close the chart div and then the wrapper div and table opened
                    ' earlier.
                    VitalSB.AppendLine("</div>")
                    VitalSB.AppendLine("</div></td></tr></table>")
                End If
            Else
                Dim ObjVBBLL As New Cylaza.Sysatro.CAS.Domain.IPVitalSignsBLL
                ' In-patient readings are fetched by IPNO, with Nothing and two empty strings for
                ' the other arguments.
                dtVitals = ObjVBBLL.GetIPPatientVitals(Request("IPNO"), Nothing, "", "")
                If (dtVitals.Rows.Count > 0) Then
                    VitalSB.AppendLine("<div ID='divVitals' style='width:100%;'>")

                    VitalSB.AppendLine("<table class='ClsMonitoring' style='width:100%;' cellspacing='0' cellpadding='0'>")
                    VitalSB.AppendLine("<tr>")
                    VitalSB.AppendLine("<th class='TableHead' align='left' style='width:2%;' ></th>")
                    ' Every row loop selects all rows sorted by VTD_DATE, so the header and each
                    ' vital row share one column order.
                    For Each dr1 As DataRow In dtVitals.Select("", "VTD_DATE")
                        VitalSB.AppendLine("<th class='TableHead' align='left' style='width:5%;' >" & ObjGenFun.GetDateString(dr1("VTD_DATE"), "hh:mm:ss tt") & "</th>")
                    Next
                    VitalSB.AppendLine("</tr>")

                    VitalSB.AppendLine("<tr>")
                    ' Both the unit label and the choice of column come from the hospital's
                    ' default unit, loaded earlier into hset.
                    VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>Temperature (<sup>o</sup>" & hset.DefaultUnitOfTemp & ")</td>")
                    For Each dr1 As DataRow In dtVitals.Select("", "VTD_DATE")
                        If hset.DefaultUnitOfTemp = "F" Then
                            ' With unit F, the stored FarenHeat value prints unconverted, and it
                            ' is blank when either FarenHeat or Temperature reads as zero.
                            ' Otherwise the Temperature column prints.
                            VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("FarenHeat") & "") = 0 Or (Val(dr1("Temperature")) & "") = 0, "", dr1("FarenHeat")) & "</td>")
                        Else
                            VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("Temperature") & "") = 0, "", dr1("Temperature")) & "</td>")
                        End If
                    Next
                    VitalSB.AppendLine("</tr>")

                    VitalSB.AppendLine("<tr>")
                    VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>Pulse (/min)</td>")
                    For Each dr1 As DataRow In dtVitals.Select("", "VTD_DATE")
                        VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("Pulse") & "") = 0, "", dr1("Pulse")) & "</td>")
                    Next
                    VitalSB.AppendLine("</tr>")

                    VitalSB.AppendLine("<tr>")
                    VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>Respiration (/min)</td>")
                    For Each dr1 As DataRow In dtVitals.Select("", "VTD_DATE")
                        VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("Respiration") & "") = 0, "", dr1("Respiration")) & "</td>")
                    Next
                    VitalSB.AppendLine("</tr>")

                    VitalSB.AppendLine("<tr>")
                    VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>BP (mm Hg)</td>")
                    For Each dr1 As DataRow In dtVitals.Select("", "VTD_DATE")
                        ' BP uses the same slash rule as the out-patient table: "120/80", "/80" or
                        ' an empty cell.
                        VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("SBP") & "") = 0, "", dr1("SBP")) & IIf(Val(dr1("SBP") & "") > 0 Or Val(dr1("DBP") & ""), "/", "") & IIf(Val(dr1("DBP") & "") = 0, "", dr1("DBP")) & "</td>")
                    Next
                    VitalSB.AppendLine("</tr>")

                    VitalSB.AppendLine("<tr>")
                    VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>PCO<sub>2</sub> (%)</td>")
                    For Each dr1 As DataRow In dtVitals.Select("", "VTD_DATE")
                        ' PCO2, SPO2, ETCO2, HCO3, CVP and pH each print blank when they read as
                        ' zero.
                        VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("PCO2") & "") = 0, "", dr1("PCO2")) & "</td>")
                    Next
                    VitalSB.AppendLine("</tr>")

                    VitalSB.AppendLine("<tr>")
                    VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>SPO<sub>2</sub> (%)</td>")
                    For Each dr1 As DataRow In dtVitals.Select("", "VTD_DATE")
                        VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("SPO2") & "") = 0, "", dr1("SPO2")) & "</td>")
                    Next
                    VitalSB.AppendLine("</tr>")

                    VitalSB.AppendLine("<tr>")
                    VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>ETCO<sub>2</sub> (%)</td>")
                    For Each dr1 As DataRow In dtVitals.Select("", "VTD_DATE")
                        VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("ETCO2") & "") = 0, "", dr1("ETCO2")) & "</td>")
                    Next
                    VitalSB.AppendLine("</tr>")

                    VitalSB.AppendLine("<tr>")
                    VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>HCO<sub>3</sub> (%)</td>")
                    For Each dr1 As DataRow In dtVitals.Select("", "VTD_DATE")
                        VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("HCO3") & "") = 0, "", dr1("HCO3")) & "</td>")
                    Next
                    VitalSB.AppendLine("</tr>")

                    VitalSB.AppendLine("<tr>")
                    VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>CVP (mm H<sub>2</sub>O)</td>")
                    For Each dr1 As DataRow In dtVitals.Select("", "VTD_DATE")
                        VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("CVP") & "") = 0, "", dr1("CVP")) & "</td>")
                    Next
                    VitalSB.AppendLine("</tr>")

                    VitalSB.AppendLine("<tr>")
                    VitalSB.AppendLine("<td class='TableData' style='vertical-align: top;'>pH</td>")
                    For Each dr1 As DataRow In dtVitals.Select("", "VTD_DATE")
                        VitalSB.AppendLine("<td align='left' style='width:5%;' >" & IIf(Val(dr1("PH") & "") = 0, "", dr1("PH")) & "</td>")
                    Next
                    VitalSB.AppendLine("</tr>")

                    VitalSB.AppendLine("</table>")
                    VitalSB.AppendLine("</div>")

                    Dim strXMLstr As String = ""
                    Dim strCat As String = ""
                    Dim strFirstDataset As String = ""
                    Dim strSecondDataset As String = ""
                    Dim strChartParams As String = "useRoundEdges='1'  bgColor='FFFFFF,FFFFFF' showBorder='0'"
                    ' The in-patient chart has its own 60%-wide div, opened and closed here, and
                    ' is added only when some reading has a non-zero SBP or DBP.
                    If (dtVitals.Select("SBP<>0 or DBP<>0", "VTD_DATE").Length > 0) Then
                        VitalSB.AppendLine("<div ID='divChart' style='width:60%;'>")

                        strXMLstr = "<graph caption='Blood pressure Charts' subcaption=''  xAxisName='Date' yAxisName='Values' showNames='1' showValues='0' decimalPrecision='0' formatNumberScale='0'  " & strChartParams & " >"
                        strFirstDataset = "<dataset seriesName='SBP'>"
                        strSecondDataset = "<dataset seriesName='DBP'>"
                        strXMLstr = strXMLstr & "<categories>"
                        For Each Drv1 As DataRow In dtVitals.Select("SBP<>0 or DBP<>0", "VTD_DATE")
                            strXMLstr = strXMLstr & "<category Label='" & ObjGenFun.GetDateString(Drv1("VTD_DATE"), "dd/MM/yy hh:mm tt") & "'/>"
                            strFirstDataset = strFirstDataset & "<set value='" & Drv1("SBP") & "' /> "
                            strSecondDataset = strSecondDataset & "<set value='" & Drv1("DBP") & "' /> "
                        Next
                        strXMLstr = strXMLstr & "</categories>"
                        strFirstDataset = strFirstDataset & "</dataset>"
                        strSecondDataset = strSecondDataset & "</dataset>"
                        strXMLstr = strXMLstr & strFirstDataset & strSecondDataset & "</graph>"
                        VitalSB.AppendLine(GetChart("MSLine", "100%", "250px", "divChart", strXMLstr))
                        VitalSB.AppendLine("</div>")
                    End If
                End If
            End If

            ' Both branches end here. [Vitals] gets an empty string when there are no readings, or
            ' when out-patient readings are all zero.
            CheckHTML = CheckHTML.Replace("[Vitals]", VitalSB.ToString)

            ' The preview is set before the PDF is made, so the page shows the record even when
            ' PDF generation fails.
            PrintAreaDiv.InnerHtml = CheckHTML
            If PDFFlag = "Y" Then
                Dim objPdf As New PDFGenerator
                objPdf.SourceHtmlString = CheckHTML
                ' The download name is the fixed prefix joined with the patient number from the
                ' query string.
                Dim pdfFileName As String = "AnasthesiaRecord_" & Request("pt_no") & ".pdf"

                objPdf.GenerateAndDownloadPdf(pdfFileName, False, False)
                Dim ErrorString As String = objPdf.ErrorString
                ' A non-blank ErrorString from the generator is logged and then thrown, so the
                ' Catch logs it a second time with the method name and URL.
                If Len(Trim(ErrorString)) > 0 Then
                    ObjGenFun.AddToLogFile("LoadAnasthesiaRecord:" & ErrorString, Nothing, "", "")
                    Throw New Exception(ErrorString)
                End If
            End If


        Catch ex As Exception
            ' Every exception ends here. It is logged with the method name, the message and the
            ' raw URL and is not rethrown, so the page renders whatever PrintAreaDiv held.
            ObjGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
