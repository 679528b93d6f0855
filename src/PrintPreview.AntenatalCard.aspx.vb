' Builds the printable antenatal card for a patient and places it in the page's print area. A
' static HTML template is read from disk, and its placeholders are filled in stages: hospital and
' patient details first, then the heading and husband's name, and finally one large block of
' generated markup that replaces "[Details]". The generated block is a two-column outer table. It
' holds the first antenatal note row's clinical summary, an investigation grid and an antenatal
' course grid. The two grids come from separate loads that share the start key read from that note
' row. HtmlText encodes every nullable cell value before it enters the markup.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Datamate.Mediware.CAS.Domain
Imports SautinSoft.RtfToHtml
Imports DatamateFx40.Mediware.CAS.Core
Imports DatamateFx40.Mediware.CAS.Domain
Imports System.Web.Script.Serialization
Imports System.Text
Imports DatamateFx40.Mediware.CAS.Domain.ClinEMR.TrialCare

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region " ANTENATAL "
    ''' <summary>
    ''' Runs the whole card build inside one Try. Any failure (missing template, bad OPN_KEY,
    ''' data-layer error) is logged by the Catch, and PrintAreaDiv is left unassigned for that
    ''' request. The StringBuilder collects only the "[Details]" markup; the other placeholders are
    ''' replaced directly in strContents.
    ''' </summary>
    Private Sub LoadAntinatalCardPrint()
        Dim objBLL As New AntenatalBLL
        Dim objData, objANN As DataTable
        Dim strContents As String
        Dim objGen As New GenFunction
        Dim StrEventPrint As String
        Dim fromDate, Todate As DateTime
        objData = New Data.DataTable
        Dim sb As New StringBuilder
        objANN = New DataTable
        strContents = ""
        Dim fld As System.IO.StreamReader

        Dim Fromdate1 As String = ""
        Dim Todate1 As String = ""
        Dim startop As String = ""

        sb.Append("")
        Dim startOpnKey As String
        Try
            spTitle.InnerText = "ANTENATAL CARD"
            ' Resolves the template from the "html" folder under the application root. "~" maps to
            ' the physical root, so the backslash separator is appended by hand.
            Dim strPath As String = Server.MapPath("~") & "\html\"
            Dim file As New IO.FileInfo(strPath & "AntenatalCard.html")
            fld = file.OpenText
            ' HtmlDecode runs on the raw template, so any entities written in the file become
            ' literal characters before placeholders are replaced.
            strContents = Server.HtmlDecode(fld.ReadToEnd)
            fld.Close()
            ' The template text goes to the hospital and patient helpers before any local
            ' placeholder replacement; "[Details]" is replaced last, after all sections are built.
            Call objGen.HospitalInformation(strContents, "")
            Call PatientDetails(strContents)
            strContents = strContents.Replace("[Heading]", "ANTENATAL CARD")

            ' Chooses the note query from the CallFrom query value. RANGEWISE is taken only when
            ' both dates are present. For example, CallFrom=RANGEWISE with an empty ToDate matches
            ' none of the ElseIf tests and falls to the final Else, which loads by OPN_KEY and
            ' DoCode instead.
            If Request("CallFrom") = "RANGEWISE" And Request("Fromdate") <> "" And Request("ToDate") <> "" Then
                ' Dates must be day-first, in dd/MM/yyyy form; the parsed values go into fromDate
                ' and Todate, which are passed to the range query.
                objGen.ConvertToDate(Request("Fromdate"), fromDate, "dd/MM/yyyy")
                objGen.ConvertToDate(Request("ToDate"), Todate, "dd/MM/yyyy")
                objANN = objBLL.LoadAntenatalNotes(0, Request("PT_NO"), "", fromDate, Todate, "")
            ElseIf Request("CallFrom") = "SHOWALL" Then
                ' SHOWALL passes key 0 and no dates, so only the patient number restricts the
                ' notes.
                objANN = objBLL.LoadAntenatalNotes(0, Request("PT_NO"), "", Nothing, Nothing, "")
            ElseIf Request("CallFrom") = "VISITWISE" Then

                ' CInt throws on a missing or non-numeric OPN_KEY. The Catch then logs it and
                ' nothing is rendered.
                objANN = objBLL.LoadAntenatalNotes(CInt(Request("OPN_KEY")), Request("PT_NO"), "", Nothing, Nothing, "")
            Else
                ' The default branch queries by visit key and DoCode, with an empty patient
                ' number.
                objANN = objBLL.LoadAntenatalNotes(CInt(Request("OPN_KEY")), "", Request("DoCode"), Nothing, Nothing, "")
            End If

            ' The outer table is opened regardless of data and closed after the course section.
            ' When nothing is found, the card still gets an empty table in "[Details]".
            sb.AppendLine("<table class='W100 LGShadow' style='width:100%;repeat-header:yes'>")
            If Not objANN Is Nothing Then
                If objANN.Rows.Count > 0 Then
                    ' Only the first returned note row feeds the summary, complications, history
                    ' and remarks sections; any further rows are not read here.
                    Dim objRow As DataRow = objANN.Rows(0)
                    ' "[HusName]" is replaced only inside this branch. When no note row is found,
                    ' the placeholder text stays in the printed card.
                    If Not IsDBNull(objRow("ANC_HUSNAME")) Then
                        strContents = strContents.Replace("[HusName]", HttpUtility.HtmlEncode(CType(objRow("ANC_HUSNAME"), String)))
                    Else
                        strContents = strContents.Replace("[HusName]", "")
                    End If
                    sb.AppendLine("<tr >")
                    sb.AppendLine("<td colspan='2'>")
                    sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGShadow W98'>")
                    sb.AppendLine("<div class='DashContent' style='margin-bottom: -10px;margin-top: 2px;'>")
                    sb.AppendLine("<table id='tblantNote' class='clsantentaldata DSTableData  TableDataHover' style='width:100%;'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:18%;font-size: 14px;'>ML</td>")
                    ' HtmlText already turns DBNull into an empty string. The IsDBNull wrappers
                    ' used on later fields therefore give the same output as passing the column
                    ' directly.
                    sb.AppendLine("<td  style='width:14%;font-size: 13px;'>" & ": " & HtmlText(objRow("ANC_MATURITY")) & "</td>")
                    sb.AppendLine("<td  style='width:16%;font-size: 14px;'>Past.Mc</td>")
                    sb.AppendLine("<td style='font-size: 13px;'>" & ": " & HtmlText(objRow("MENSTRUAL")) & "</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td  style='width:18%;font-size: 14px;'>UPT</td>")
                    ' The UPT value comes from AND_PHYEXAMDATE and is formatted day-first by
                    ' GetDateString. With colspan 3 it takes the rest of the four-column row.
                    sb.AppendLine("<td colspan='3' style='width:14%;font-size: 13px;'>" & ": " & If(Not IsDBNull(objRow("AND_PHYEXAMDATE")), objGen.GetDateString(objRow("AND_PHYEXAMDATE"), "dd/MM/yyyy"), "") & "</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:18%;font-size: 14px;'>Gravida</td>")
                    sb.AppendLine("<td style='width:14%;font-size: 13px;'>" & ": " & HtmlText(If(Not IsDBNull(objRow("GRAVIDA")), objRow("GRAVIDA"), "")) & "</td>")
                    sb.AppendLine("<td style='width:16%;font-size: 14px;'>Para</td>")
                    sb.AppendLine("<td style='font-size: 13px;'>" & ": " & HtmlText(If(Not IsDBNull(objRow("para")), objRow("para"), "")) & "</td>")
                    sb.AppendLine("</tr>")


                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:18%;font-size: 14px;'>Total Live Births</td>")
                    sb.AppendLine("<td style='width:14%;font-size: 13px;'>" & ": " & HtmlText(If(Not IsDBNull(objRow("TOT_LIVE_BIRTH")), objRow("TOT_LIVE_BIRTH"), "")) & "</td>")
                    sb.AppendLine("<td style='width:16%;font-size: 14px;'>Total Abortions</td>")
                    sb.AppendLine("<td style='font-size: 13px;'>" & ": " & HtmlText(If(Not IsDBNull(objRow("TOT_ABORTION")), objRow("TOT_ABORTION"), "")) & " </td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:18%;font-size: 14px;'>LMP</td>")
                    ' LMP and EDD are formatted the same way as the UPT date, and each falls back
                    ' to an empty cell when null.
                    sb.AppendLine("<td  style='width:14%;font-size: 13px;'>" & ": " & If(Not IsDBNull(objRow("LMP")), objGen.GetDateString(objRow("LMP"), "dd/MM/yyyy"), "") & "</td>")
                    sb.AppendLine("<td  style='width:16%;font-size: 14px;'>EDD</td>")
                    sb.AppendLine("<td style='font-size: 13px;'>" & ": " & If(Not IsDBNull(objRow("EDD")), objGen.GetDateString(objRow("EDD"), "dd/MM/yyyy"), "") & "</td>")
                    sb.AppendLine("</tr>")

                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:18%;font-size: 14px;'>BLOOD GROUP</td>")

                    ' The stored blood group code is translated to its display alias through the
                    ' blood bank lookup. A null code, or a code with no matching row, leaves a
                    ' cell holding just the colon.
                    If Not IsDBNull(objRow("BG_CODE")) Then
                        Dim ObjBloodBankBll As New BloodBankBLL
                        Dim dtbg As New DataTable
                        dtbg = ObjBloodBankBll.GetBloodGroups("", CStr(objRow("BG_CODE")))
                        If dtbg.Rows.Count > 0 Then
                            ' ToString turns a DBNull alias into an empty string, so the value
                            ' shown is always the alias text, possibly empty.
                            sb.AppendLine("<td style='width:14%;font-size: 13px;'>" & ": " & HtmlText(If(Not IsDBNull(dtbg.Rows(0)("BGC_Alias").ToString), dtbg.Rows(0)("BGC_Alias").ToString, "")) & "</td>")
                        Else
                            sb.AppendLine("<td style='width:14%;'>:</td>")
                        End If
                    Else
                        sb.AppendLine("<td style='width:14%;'>:</td>")

                    End If
                    sb.AppendLine("<td style='width:16%;font-size: 14px;'>ICT</td>")

                    sb.AppendLine("<td style='font-size: 13px;'>" & ": " & HtmlText(If(Not IsDBNull(objRow("ANC_ICT")), objRow("ANC_ICT"), "")) & "</td>")


                    sb.AppendLine("</tr>")

                    sb.AppendLine("</table>")
                    sb.AppendLine("</div>")
                    sb.AppendLine("</div>")

                    sb.AppendLine("</td>")
                    sb.AppendLine("</tr>")

                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td colspan='2'>")
                    ' Complications span both outer columns. Maternal text comes from
                    ' ANC_MARITALHIST and Foetal text from US_FL.
                    sb.AppendLine("<h4  class='TSDashBoard'>COMPLICATIONS</h4>")
                    sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    sb.AppendLine("<div class='DashContent' style='margin-bottom: -10px;margin-top: 2px;'>")
                    sb.AppendLine("<table id='tblantComplications' class='clsantentaldata TableData  TableDataHover' style='width:100%;' cellspacing='0' cellpadding='5'>")
                    sb.AppendLine("<tr>")

                    sb.AppendLine("<td style='width:15%;font-size: 14px;'>Maternal</td>")
                    sb.AppendLine("<td style='width:85%;font-size: 13px;'>" & ": " & HtmlText(If(Not IsDBNull(objRow("ANC_MARITALHIST")), objRow("ANC_MARITALHIST"), "")) & " </td>")
                    sb.AppendLine("</tr>")

                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:15%;font-size: 14px;'>Foetal</td>")
                    sb.AppendLine("<td style='width:85%;font-size: 13px;'>" & ": " & HtmlText(If(Not IsDBNull(objRow("US_FL")), objRow("US_FL"), "")) & "</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")

                    sb.AppendLine("</table>")
                    sb.AppendLine("</div>")
                    sb.AppendLine("</div>")
                    sb.AppendLine("</td>")
                    sb.AppendLine("</tr>")

                    ' This outer row has no colspan, so obstetric history sits in the left column
                    ' and medical/surgical history in the right one.
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>")
                    sb.AppendLine("<h4 class='TSDashBoard'>PAST OBSTETRIC HISTORY</h4>")
                    sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    sb.AppendLine("<div class='DashContent' style='margin-bottom:-10px;margin-top: 2px;'>")
                    sb.AppendLine("<table id='tblantPastObstetric' class='clsantentaldata TableData  TableDataHover' style='width:100%;' cellspacing='0' cellpadding='5'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:15%;font-size: 14px;'>FIRST</td>")
                    ' The five obstetric rows read ANC_USG1 through ANC_USG5 in order, labelled
                    ' FIRST through FIFTH.
                    sb.AppendLine("<td style='width:85%;font-size: 13px;'>" & ": " & HtmlText(objRow("ANC_USG1")) & "</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:15%;font-size: 14px;'>SECOND</td>")
                    sb.AppendLine("<td style='width:85%;font-size: 13px;'>" & ": " & HtmlText(objRow("ANC_USG2")) & "</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:15%;font-size: 14px;'>THIRD</td>")
                    sb.AppendLine("<td style='width:85%;font-size: 13px;'>" & ": " & HtmlText(objRow("ANC_USG3")) & "</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:15%;font-size: 14px;'>FOURTH</td>")
                    sb.AppendLine("<td style='width:85%;font-size: 13px;'>" & ": " & HtmlText(objRow("ANC_USG4")) & "</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:15%;font-size: 14px;'>FIFTH</td>")
                    sb.AppendLine("<td style='width:85%;font-size: 13px;'>" & ": " & HtmlText(objRow("ANC_USG5")) & "</td>")
                    sb.AppendLine("</tr>")

                    sb.AppendLine("</table>")
                    sb.AppendLine("</div>")
                    sb.AppendLine("</div>")
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td>")
                    sb.AppendLine("<h4 class='TSDashBoard'>PAST MEDICAL/SURGICAL HISTORY</h4>")
                    sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    sb.AppendLine("<div class='DashContent' style='margin-bottom: -10px;margin-top: 2px;'>")
                    sb.AppendLine("<table id='tblantPastMedical' class='clsantentaldata TableData  TableDataHover' style='width:100%;' cellspacing='0' cellpadding='5'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:15%;font-size: 14px;'>MEDICAL</td>")
                    sb.AppendLine("<td style='width:85%;font-size: 13px;'>" & ": " & HtmlText(objRow("ANC_MEDICALHIST")) & "</td>")

                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:15%;font-size: 14px;'>SURGICAL</td>")
                    sb.AppendLine("<td style='width:85%;font-size: 13px;'>" & ": " & HtmlText(objRow("ANC_PASTSURGICAL")) & "</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:15%;font-size: 14px;'>ALLERGY</td>")
                    sb.AppendLine("<td style='width:85%;font-size: 13px;'>" & ": " & HtmlText(objRow("ANC_ALLERGIES")) & "</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:15%;font-size: 14px;'>OTHERS</td>")
                    sb.AppendLine("<td style='width:85%;font-size: 13px;'>" & ": " & HtmlText(objRow("ANC_OTHERS")) & "</td>")

                    sb.AppendLine("</tr>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:15%;font-size: 14px;'>ANC</td>")
                    ' The ANC line shows DA_ANTENOTES from the same first note row.
                    sb.AppendLine("<td style='width:85%;font-size: 13px;'>" & ": " & HtmlText(objRow("DA_ANTENOTES")) & "</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("</table>")
                    sb.AppendLine("</div>")
                    sb.AppendLine("</div>")
                    sb.AppendLine("</td>")
                    sb.AppendLine("</tr>")

                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td colspan='2'>")

                    sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGShadow W98'>")
                    sb.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-top: 2px;'>")
                    sb.AppendLine("<table id='tblantRemark' class='clsantentaldata TableData  TableDataHover' style='width:100%;' cellspacing='0' cellpadding='5'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:15%;font-size: 14px;'>REMARKS</td>")
                    ' Remarks come from ANC_REVIEW and close the per-note part of the card.
                    sb.AppendLine("<td style='width:85%;font-size: 13px;'>" & ": " & HtmlText(objRow("ANC_REVIEW")) & "</td>")
                    sb.AppendLine("</tr>")
                    sb.AppendLine("</table>")
                    sb.AppendLine("</div>")
                    sb.AppendLine("</div>")
                    sb.AppendLine("</td>")
                    sb.AppendLine("</tr>")
                    ' ANN_STARTOPNKEY scopes the investigation and course loads below, and a null
                    ' value becomes "0". When no note row was loaded, this block is skipped and
                    ' startOpnKey stays Nothing for those loads.
                    If Not IsDBNull(objRow("ANN_STARTOPNKEY")) Then
                        startOpnKey = CStr(objRow("ANN_STARTOPNKEY"))
                    Else
                        startOpnKey = CStr(0)
                    End If

                End If
            End If


            Dim objMr As New DataTable
            ' Investigations are loaded by patient number and start key, with 0 as the first
            ' argument. The section, header row included, is emitted only when rows come back.
            objMr = objBLL.LoadObstetricsRemarks(0, Request("PT_NO"), startOpnKey)
            If objMr.Rows.Count > 0 Then

                sb.AppendLine("<tr>")
                sb.AppendLine("<td colspan='2'>")
                sb.AppendLine("<h4 class='TSDashBoard'>INVESTIGATION</h4>")
                sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                sb.AppendLine("<div class='DashContent' style='margin-bottom:-20px;margin-top: 2px;'>")
                sb.AppendLine("<table id='tblantInvestigation' class='TableData  TableDataHover CommonTable' cellspacing='0' cellpadding='5' style='width:100%;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td style='font-size: 14px;' class='TableHead'>Sl.No</td>")
                sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> Date</td>")
                sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> Haemoglobin</td>")
                sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> Platelet</td>")
                sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> BT</td>")
                sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> CT</td>")
                sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> HBSAG</td>")
                sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> VRDL</td>")
                sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> HIV</td>")
                sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> TSH</td>")
                sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> GTT</td>")
                sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> RBS</td>")
                sb.AppendLine("</tr>")
                ' count gives the serial number shown in the first column, starting at 1 for the
                ' first returned row.
                Dim count As Integer = 0
                For Each dr As DataRow In objMr.Rows
                    sb.AppendLine("<tr>")
                    count = count + 1
                    sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & count & "</td>")
                    ' Each cell uses HtmlEncode on ToString, so DBNull prints as an empty string,
                    ' the same result HtmlText would give.
                    sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HttpUtility.HtmlEncode(dr("ORD_Date").ToString()) & "</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HttpUtility.HtmlEncode(dr("ORC_Haemoglobin").ToString()) & "</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HttpUtility.HtmlEncode(dr("ORC_Platelet").ToString()) & "</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HttpUtility.HtmlEncode(dr("ORC_BT").ToString()) & "</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HttpUtility.HtmlEncode(dr("ORC_CT").ToString()) & "</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HttpUtility.HtmlEncode(dr("ORC_HBSAG").ToString) & "</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HttpUtility.HtmlEncode(dr("ORC_VRDL").ToString()) & "</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HttpUtility.HtmlEncode(dr("ORC_HIV").ToString()) & "</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HttpUtility.HtmlEncode(dr("ORC_TSH").ToString()) & "</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HttpUtility.HtmlEncode(dr("ORC_GTT").ToString()) & "</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HttpUtility.HtmlEncode(dr("ORC_RBS").ToString()) & "</td>")
                    sb.AppendLine("</tr>")
                Next
                sb.AppendLine("</table>")
                sb.AppendLine("</div>")
                sb.AppendLine("</div>")
                sb.AppendLine("</td>")
                sb.AppendLine("</tr>")

            End If
            ' Course rows use the same patient number and start key as the investigations, plus a
            ' "Y" argument. Their table appears only for a non-empty result.
            objData = objBLL.LoadAntenatalCourse(0, Request("PT_NO"), "Y", startOpnKey)

            If Not objData Is Nothing Then
                If objData.Rows.Count > 0 Then

                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td colspan='2'>")
                    sb.AppendLine("<h4 class='TSDashBoard'>ANTENATAL COURSES</h4>")
                    sb.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    sb.AppendLine("<div class='DashContent' style='margin-bottom: -10px;margin-top: 2px;'>")
                    sb.AppendLine("<table id='tblantenatalCourse' class='clsantentaldata TableData  TableDataHover' style='width:100%;' cellspacing='0' cellpadding='5'>")
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableHead'>Sl.No</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableHead'>Date</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> Weight(Kg)</td>")
                    sb.AppendLine("<td style='font-size: 14px;'class='TableHead'> BP</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> Ut</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> Pre</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableHead'> FHS</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableHead clsNewFormat'> On Examination</td>")
                    sb.AppendLine("<td style='font-size: 14px;' class='TableHead clsNewFormat'> Advise</td>")
                    sb.AppendLine("</tr>")
                    ' iCount numbers the course rows independently of the investigation counter,
                    ' again from 1.
                    Dim iCount As Integer = 0

                    For Each objRow As DataRow In objData.Rows
                        iCount = iCount + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & CStr(iCount) & "</td>")
                        ' AC_DATE passes through HtmlText and therefore CStr. A date value is
                        ' formatted by the current culture, not the dd/MM/yyyy pattern used in the
                        ' summary.
                        sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HtmlText(objRow("AC_DATE")) & "</td>")
                        ' Val reads the leading number of the weight text, and comparing a Double
                        ' with Nothing means comparing with 0. For example, "62.5" prints 62.5,
                        ' while "0", an empty value or "abc" (Val gives 0) prints blank. IIf
                        ' evaluates both branches before choosing.
                        sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HtmlText(IIf(Val(objRow("AC_WEIGHT").ToString) = Nothing, "", objRow("AC_WEIGHT"))) & "</td>")
                        sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HtmlText(objRow("AC_BP")) & "</td>")
                        sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HtmlText(objRow("ACC_UT")) & "</td>")
                        sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HtmlText(objRow("AC_PRESENTN")) & "</td>")
                        sb.AppendLine("<td style='font-size: 14px;' class='TableData'>" & HtmlText(objRow("AC_FH")) & "</td>")
                        ' On-examination text comes from AC_COMM; the wrapping styles let long
                        ' free text break inside the cell.
                        sb.AppendLine("<td style='font-size: 14px;' class='TableData' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>" & HtmlText(objRow("AC_COMM")) & "</td>")

                        ' The Advise column is filled from ACC_COMPLAINTS and encoded directly
                        ' rather than through HtmlText.
                        sb.AppendLine("<td style='font-size: 14px;' class='TableData' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>" & HttpUtility.HtmlEncode(objRow("ACC_COMPLAINTS").ToString) & "</td>")

                        sb.AppendLine("</tr>")

                    Next
                    sb.AppendLine("</table>")
                    sb.AppendLine("</div>")
                    sb.AppendLine("</div>")
                    sb.AppendLine("</td>")
                    sb.AppendLine("</tr>")
                End If
            End If

            ' The outer table is closed before substitution, so "[Details]" receives every section
            ' built above in one piece.
            sb.AppendLine("</table>")
            strContents = strContents.Replace("[Details]", sb.ToString)
            ' The finished template is written as raw HTML into the print div. Field values reach
            ' it only after encoding, but template and helper output are inserted as they are.
            PrintAreaDiv.InnerHtml = strContents
        Catch ex As Exception
            ' The log entry records the method name, exception message and raw request URL. The
            ' exception is not rethrown, so the page still renders without card content.
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Turns a data cell into HTML-safe text. Nothing or DBNull yields "", and anything else is
    ''' converted with CStr and then HTML-encoded, so markup characters in stored notes print as
    ''' text.
    ''' </summary>
    Private Function HtmlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return HttpUtility.HtmlEncode(CStr(value))
    End Function

#End Region

End Class
