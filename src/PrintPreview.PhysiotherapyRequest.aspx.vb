Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.IO
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpServerUtility
Imports System
Imports System.Reflection
Imports System.Object
Imports Cylaza.Sysatro.PdfGenerator
Imports System.Web.HttpApplication
Imports SautinSoft.RtfToHtml
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.UI.HtmlControls
Imports System.Globalization
Imports System.Drawing

Partial Class EMR_PrintPreview

    Inherits System.Web.UI.Page

    'M0060974 - 29/06/2020 - Span Title is displayed in Pdf
    'M0067500 Grapesummary
    'M0073139 - Phase 4 development of HIMS-Seperate Page for other private Hospital


    Private Sub LoadPhysioTherapyRequest()
        'Start----- 0060974 - 29/06/2020 - Span Title is displayed in Pdf
        Dim ObjPhysiotherapyBLL As New PhysiotherapyBLL
        ' Each BLL and DataTable declared here is local to this call, so nothing is shared across
        ' requests; every value shown on the page comes from the query string, the session or
        ' these lookups.
        Dim ObjPatientBLL As New PatientBLL
        Dim objPhysioScheduleBLL As New PhysiotherapyScheduleBLL
        Dim dtStopReason As New DataTable
        Dim dtDetails As New DataTable
        Dim genFun As New GenFunction
        Dim PTCriteria As Criteria
        Dim dtPatient As New DataTable
        PTCriteria = New Criteria
        Dim objDoctorDto As New DoctorDto
        Dim objDoctorBll As New DoctorBLL
        Dim objAppointmentBLL As New AppointmentBLL
        Dim DOCCode As String = ""

        ' Holds the whole HTML template as one string; bracketed tokens such as [PatientName] are
        ' swapped out step by step below, and the finished string is assigned to PrintAreaDiv only
        ' at the very end.
        Dim PhysioRequest As String = ""
        Dim OPIPTYP As String = ""
        ' One builder is reused for three sections (details table, diagnosis, treatment) and is
        ' cleared between them, so each section starts from empty text.
        Dim stringBuilder As New StringBuilder()
        stringBuilder.Append("")
        Dim increment As Integer = 1
        Dim visittype As String = ""
        Dim date2 As Date
        ' Any exception in the steps below goes to the Catch, which logs it and returns without
        ' setting PrintAreaDiv, so the print area keeps whatever markup the page already had.
        Try
            spTitle.InnerText = "" 'M0060974 - 29/06/2020 - Span Title is displayed in Pdf

            'M0073139 - Starts
            divtitle.Visible = False
            'LOADING FOR PHYSIO THERAPY REQUEST

            Dim strRegFilePath As String = Server.MapPath("~") & "\html\"

            ' The template is read from the html folder under the application root; a missing file
            ' raises an exception, which ends in the Catch.
            Dim printAreaContent As FileInfo = New FileInfo(strRegFilePath & "PhysioRequest.html")
            Dim reader As StreamReader = printAreaContent.OpenText()
            ' HtmlDecode turns entities in the file back into plain characters before the tokens
            ' are replaced, so the tokens must appear in the file as plain text.
            PhysioRequest = Server.HtmlDecode(reader.ReadToEnd())
            reader.Close()
            genFun.HospitalInformation(PhysioRequest, "")

            ' The patient is looked up by the PT_NO query value alone. When no row comes back, the
            ' whole block is skipped and the patient tokens stay in the output as literal text.
            dtPatient = ObjPatientBLL.GetPatientById(Request("PT_NO"), "", "", "", "")
            If dtPatient.Rows.Count > 0 Then
                PhysioRequest = PhysioRequest.Replace("[PatientID]", HttpUtility.HtmlEncode(dtPatient.Rows(0)("PT_NO").ToString()))
                ' vbProperCase puts each word in capitals followed by lower case, so an
                ' all-capital stored name prints in title case.
                PhysioRequest = PhysioRequest.Replace("[PatientName]", HttpUtility.HtmlEncode(StrConv(dtPatient.Rows(0)("PTC_PTNAME"), vbProperCase)))

                'Patient Address

                If Not IsDBNull(dtPatient.Rows(0)("PTC_LOADD1")) And Not IsDBNull(dtPatient.Rows(0)("PTC_LOADD2")) Then
                    PhysioRequest = PhysioRequest.Replace("[Address1]", HttpUtility.HtmlEncode(dtPatient.Rows(0)("PTC_LOADD1").ToString + "," + dtPatient.Rows(0)("PTC_LOADD2").ToString))
                Else
                    PhysioRequest = PhysioRequest.Replace("[Address1]", HttpUtility.HtmlEncode(dtPatient.Rows(0)("PTC_LOADD1").ToString + dtPatient.Rows(0)("PTC_LOADD2").ToString))
                End If

                ' Same rule for the second address line, built from the third and fourth address
                ' columns.
                If Not IsDBNull(dtPatient.Rows(0)("PTC_LOADD3")) And Not IsDBNull(dtPatient.Rows(0)("PTC_LOADD4")) Then
                    PhysioRequest = PhysioRequest.Replace("[Address2]", HttpUtility.HtmlEncode(dtPatient.Rows(0)("PTC_LOADD3").ToString + "," + dtPatient.Rows(0)("PTC_LOADD4").ToString))
                Else
                    PhysioRequest = PhysioRequest.Replace("[Address2]", HttpUtility.HtmlEncode(dtPatient.Rows(0)("PTC_LOADD3").ToString + dtPatient.Rows(0)("PTC_LOADD4").ToString))
                End If


                PhysioRequest = PhysioRequest.Replace("[Sex]", GetGender(dtPatient.Rows(0)("PTC_SEX")))
                ' The stored age uses single-letter unit codes. Replace is case-sensitive and the
                ' words it inserts hold no uppercase M or D, so "2Y3M" becomes "2Years3Months"
                ' without one word being rewritten by a later step.
                Dim PTPRIAGE As String = dtPatient.Rows(0)("PtAge").ToString()
                PTPRIAGE = PTPRIAGE.Replace("Y", "Years")
                PTPRIAGE = PTPRIAGE.Replace("M", "Months")
                PTPRIAGE = PTPRIAGE.Replace("D", "Days")


                PhysioRequest = PhysioRequest.Replace("[Age]", HttpUtility.HtmlEncode(PTPRIAGE))
            End If

            ' Print time uses a 12-hour clock with an AM/PM marker and the invariant culture, so
            ' the layout does not change with the server's regional settings. Replace swaps every
            ' occurrence of the token.
            PhysioRequest = PhysioRequest.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            PhysioRequest = PhysioRequest.Replace("[UserName]", HttpUtility.HtmlEncode(StrConv(Session("UserName"), vbProperCase)))

            PhysioRequest = PhysioRequest.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            PhysioRequest = PhysioRequest.Replace("[UserName]", HttpUtility.HtmlEncode(StrConv(Session("UserName"), vbProperCase)))

            ' Len of a missing query value is 0, so without DoCode control falls to the next
            ' branch. Retrieve(...)(0) takes the first match; if nothing matches, the indexer
            ' throws and the Catch ends the render.
            If Len(Request("DoCode")) > 0 Then
                PTCriteria.Add("DoCode", "=", Request("DoCode"), "")
                objDoctorDto = objDoctorBll.Retrieve(PTCriteria)(0)
                PhysioRequest = PhysioRequest.Replace("[DoctorName]", HttpUtility.HtmlEncode(objDoctorDto.DocName.ToString()))
                PhysioRequest = PhysioRequest.Replace("[DocQualification]", HttpUtility.HtmlEncode(objDoctorDto.DocQualification.ToString()))
                PhysioRequest = PhysioRequest.Replace("[Speciality]", HttpUtility.HtmlEncode(objDoctorDto.Speciality.ToString()))
                ' Only the department name is encoded and proper-cased; the "Department of "
                ' prefix is literal markup text.
                PhysioRequest = PhysioRequest.Replace("[Department]", "Department of " & HttpUtility.HtmlEncode(StrConv(objDoctorDto.DepartmentName.ToString(), vbProperCase)))
            ElseIf Len(DOCCode) > 0 Then
                PTCriteria.Add("DoCode", "=", DOCCode, "")
                objDoctorDto = objDoctorBll.Retrieve(PTCriteria)(0)
                PhysioRequest = PhysioRequest.Replace("[DoctorName]", "Dr." & HttpUtility.HtmlEncode(objDoctorDto.DocName.ToString()))
                PhysioRequest = PhysioRequest.Replace("[DocQualification]", HttpUtility.HtmlEncode(objDoctorDto.DocQualification.ToString()))
                PhysioRequest = PhysioRequest.Replace("[Speciality]", HttpUtility.HtmlEncode(objDoctorDto.Speciality.ToString()))
                PhysioRequest = PhysioRequest.Replace("[Department]", "Department of " & HttpUtility.HtmlEncode(StrConv(objDoctorDto.DepartmentName.ToString(), vbProperCase)))
            Else
                ' hiding doctor label when doctor is not allocated
                Dim objGenFunction As New GenFunction
                ' With no doctor, a jQuery call hiding the element with id hideAbleDRLbl is sent
                ' through RunScript, and all four doctor tokens are blanked so no placeholders
                ' print.
                objGenFunction.RunScript(Me, "$('#hideAbleDRLbl').hide()", True)
                PhysioRequest = PhysioRequest.Replace("[DoctorName]", "")
                PhysioRequest = PhysioRequest.Replace("[DocQualification]", "")
                PhysioRequest = PhysioRequest.Replace("[Speciality]", "")
                PhysioRequest = PhysioRequest.Replace("[Department]", "")
            End If
            'Start M0040191 - IP -Condition - in DischargeSummary,Referral, Progress summary Print – Incorrect doctor details shows
            PatientDetails(PhysioRequest)
            'End M0040191 

            Dim dtPhyDocName As DataTable = ObjPhysiotherapyBLL.GetPhyDocName(Request("PhysioCode"), Request("PT_NO"))

            ' Both the Nothing check and the row count are needed before reading row 0; each
            ' column is checked for DBNull on its own, and a null column blanks only its own
            ' token.
            If Not dtPhyDocName Is Nothing Then
                If dtPhyDocName.Rows.Count > 0 Then
                    If Not IsDBNull(dtPhyDocName.Rows(0)("doc_name")) Then
                        PhysioRequest = PhysioRequest.Replace("[DoctorName]", HttpUtility.HtmlEncode(dtPhyDocName.Rows(0)("doc_name").ToString))
                    Else
                        PhysioRequest = PhysioRequest.Replace("[DoctorName]", String.Empty)
                    End If

                    If Not IsDBNull(dtPhyDocName.Rows(0)("DOC_QUAL")) Then
                        PhysioRequest = PhysioRequest.Replace("[DocQualification]", HttpUtility.HtmlEncode(dtPhyDocName.Rows(0)("DOC_QUAL").ToString))
                    Else
                        PhysioRequest = PhysioRequest.Replace("[DocQualification]", String.Empty)
                    End If

                    If Not IsDBNull(dtPhyDocName.Rows(0)("spc_desc")) Then
                        PhysioRequest = PhysioRequest.Replace("[Speciality]", HttpUtility.HtmlEncode(dtPhyDocName.Rows(0)("spc_desc").ToString))
                    Else
                        PhysioRequest = PhysioRequest.Replace("[Speciality]", String.Empty)
                    End If
                    If Not IsDBNull(dtPhyDocName.Rows(0)("dpc_desc")) Then
                        PhysioRequest = PhysioRequest.Replace("[Department]", "Department of " & HttpUtility.HtmlEncode(dtPhyDocName.Rows(0)("dpc_desc").ToString))
                    Else
                        PhysioRequest = PhysioRequest.Replace("[Department]", String.Empty)
                    End If
                End If
            End If
            OPIPTYP = Request("OPIP")
            ' Only the first returned row feeds the header fields below; extra rows are ignored.
            ' With no rows, the [REFDOCSECTION], [ReqBy], [Physiotherapist], [StartDate] and
            ' [Duration] tokens stay unreplaced.
            dtDetails = objPhysioScheduleBLL.PhysiodetailsPrint(Request("PT_NO"), Request("PhysioCode"), Request("OPIP"), Request("VisitNo"), Request("DoCode"))

            If dtDetails.Rows.Count > 0 Then
                Dim REFDOCTOR As String
                ' The referring-doctor row is built as full table markup first; it is inserted
                ' only when REFEREDDOCTOR is not null, otherwise the token is removed and the row
                ' does not appear at all.
                REFDOCTOR = " <tr style='border: solid;border-width: 1px 0;' rowspan='2'><td style='padding-bottom:1em;'><b>Ref Doctor</b></td><td style='padding-bottom:1em;'><b>:&nbsp;</b></td>"
                REFDOCTOR += "<td style='white-space:pre-wrap;padding-bottom:1em;'>" & HttpUtility.HtmlEncode(dtDetails.Rows(0)("REFEREDDOCTOR").ToString()) & "</td></tr>"
                If Not IsDBNull(dtDetails.Rows(0)("REFEREDDOCTOR")) Then
                    PhysioRequest = PhysioRequest.Replace("[REFDOCSECTION]", REFDOCTOR)
                Else
                    PhysioRequest = PhysioRequest.Replace("[REFDOCSECTION]", "")
                End If

                PhysioRequest = PhysioRequest.Replace("[ReqBy]", HttpUtility.HtmlEncode(dtDetails.Rows(0)("REQDOCTOR").ToString()))

                PhysioRequest = PhysioRequest.Replace("[Physiotherapist]", HttpUtility.HtmlEncode(dtDetails.Rows(0)("Physiotherapist").ToString()))

                ' The start date goes in as the column's default ToString, so its format follows
                ' the server culture, unlike the invariant dd/MM/yyyy used in the tables below.
                PhysioRequest = PhysioRequest.Replace("[StartDate]", HttpUtility.HtmlEncode(dtDetails.Rows(0)("PHY_STARTDATE").ToString()))

                ' " days" is appended after encoding, so a duration of 10 prints as "10 days", and
                ' an empty value prints as " days".
                PhysioRequest = PhysioRequest.Replace("[Duration]", HttpUtility.HtmlEncode(dtDetails.Rows(0)("PHN_DURATION").ToString()) + " days")

            End If
            ' Procedure rows are fetched whatever the OPIP value is, but a table is built only for
            ' "OP" or "IP". For any other value, or no rows, the builder is still empty and
            ' [Details] is removed.
            dtStopReason = objPhysioScheduleBLL.PhysioProcedurePrintOPIP(Request("PT_NO"), Request("PhysioCode"), Request("VisitNo"), Request("DoCode"), Request("OPIP"))

            If Request("OPIP") = "OP" Then
                If dtStopReason.Rows.Count > 0 Then
                    Dim PhysioTherapyContent As String = ""
                    ' curdate starts as Date's default value, so the first dated row always counts
                    ' as a new date and gets a date heading.
                    Dim curdate As Date = Nothing
                    stringBuilder.AppendLine("<table class='TableData' style='width:100%;margin-top:25px;border-spacing:0;'>")
                    stringBuilder.AppendLine("<tr>")
                    stringBuilder.AppendLine("<th style='color: rgb(36, 36, 240); font-size: larger;border-bottom-style:groove;border-bottom-width:thin;width:10%;margin-left:0px;'><div style='float:left;'><b> Requested Date</b></div></th>")
                    stringBuilder.AppendLine("<th style='color: rgb(36, 36, 240); font-size: larger;border-bottom-style:groove;border-bottom-width:thin;width:40%;margin-left:0px;'><div style='float:left;'><b>Procedure</b></div></th>")
                    stringBuilder.AppendLine("<th style='color: rgb(36, 36, 240); font-size: larger;border-bottom-style:groove;border-bottom-width:thin;width:25%;margin-left:0px;'><div style='float:left;'> <b>Remarks</b></div></th>")
                    stringBuilder.AppendLine("<th style='color: rgb(36, 36, 240); font-size: larger;border-bottom-style:groove;border-bottom-width:thin;width:25%;margin-left:0px;'><div style='float:left;'><b> Stopped Reason</b></div></th>")
                    stringBuilder.AppendLine("</tr>")
                    ' Rows are grouped by PHY_DATE only when equal dates come next to each other
                    ' in the returned order. A date heading row, a spacer row and a fresh row
                    ' opening with an empty first cell are written whenever the date differs from
                    ' the previous row's date; otherwise just the empty first cell is written.
                    For Each dr As DataRow In dtStopReason.Rows

                        stringBuilder.AppendLine("<tr>")
                        If Not IsDBNull(dr("PHY_DATE")) Then
                            date2 = dr("PHY_DATE")
                            ' curdate still holds the previous row's date here, because it is only
                            ' updated at the end of the loop body.
                            If curdate <> date2 Then
                                stringBuilder.AppendLine("<td colspan='5' style='border-bottom-color:white;'></td><tr>")
                                stringBuilder.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top;width:10%;'><div>" & CDate(dr("PHY_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "</div></td><td colspan='3'></td></tr><tr style='height:4px;'><td colspan='4' style='border-bottom-color:white;' ></td></tr><tr><td style='border-bottom-color:white;width:10%;'></td>")
                            Else
                                stringBuilder.AppendLine("<td class='TableData' style='border-bottom-color:white;width:10%;'></td>")
                            End If

                        End If


                        ' Without a procedure description the row gets a single empty cell, and
                        ' its remarks and stop reason are not written.
                        If Not IsDBNull(dr("PDC_DESC")) Then


                            ' A non-null PHY_STOPDATE marks the procedure with a "[Stopped
                            ' Schedule]" suffix after the encoded description.
                            If Not IsDBNull(dr("PHY_STOPDATE")) Then
                                stringBuilder.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top;border-bottom-color:white;width:40%;'><div style='overflow:hidden;text-overflow:ellipsis;width:100%;height:20px;'>" & HttpUtility.HtmlEncode(dr("PDC_DESC").ToString()) & "   [Stopped Schedule]</div></td>")
                            Else
                                stringBuilder.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top;border-bottom-color:white;width:40%;'><div style='overflow:hidden;text-overflow:ellipsis;width:100%;height:20px;'>" & HttpUtility.HtmlEncode(dr("PDC_DESC").ToString()) & "</div></td>")

                            End If

                            If Not IsDBNull(dr("PHY_REMARKS")) Then
                                stringBuilder.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top;border-bottom-color:white;width:25%;'><div style='overflow:hidden;text-overflow:ellipsis;width:100%;white-space:normal;'>" & HttpUtility.HtmlEncode(dr("PHY_REMARKS").ToString()) & "</div></td>")

                            Else
                                stringBuilder.AppendLine("<td class='TableData' style='border-bottom-color:white;width:25%;'><div style='overflow:hidden;text-overflow:ellipsis;width:100%;'></div></td>")
                            End If

                            If Not IsDBNull(dr("PHY_STOPREASON")) Then


                                ' The stop reason prints only on the first row of each date group,
                                ' since curdate has not yet been updated for this row. For
                                ' example, with two rows on one date and one on the next, the
                                ' second row's reason is left blank.
                                date2 = dr("PHY_DATE")
                                If curdate <> date2 Then
                                    stringBuilder.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top;border-bottom-color:white;width:25%;white-space:normal;'>" & HttpUtility.HtmlEncode(dr("PHY_STOPREASON").ToString()) & "</td>")

                                Else
                                    stringBuilder.AppendLine("<td class='TableData' style='border-bottom-color:white;width:25%;'></td>")
                                End If
                            Else
                                stringBuilder.AppendLine("<td class='TableData' style='border-bottom-color:white;width:25%;'></td>")
                            End If
                        Else
                            stringBuilder.AppendLine("<td class='TableData' style='border-bottom-color:white;width:25%;'></td>")
                        End If
                        ' Updating curdate last is what lets the date-change tests above compare
                        ' against the previous row.
                        If Not IsDBNull(dr("PHY_DATE")) Then curdate = dr("PHY_DATE")

                    Next
                    ' The closing tags are appended after the loop; the markup written inside the
                    ' loop leaves each data row open for the next row's tags.
                    stringBuilder.AppendLine("</tr>")
                    stringBuilder.AppendLine("</table>")
                    stringBuilder.AppendLine("</div>")

                End If
            ElseIf Request("OPIP") = "IP" Then
                ' The inpatient table adds a Requested Session column between the date and the
                ' procedure; grouping by date works the same way as in the outpatient table.
                If dtStopReason.Rows.Count > 0 Then
                    ' PscDesc remembers the last session printed so that each session label
                    ' appears once inside a date group.
                    Dim curdate As Date = Nothing
                    Dim PscDesc As String = ""

                    stringBuilder.AppendLine("<table class='TableData' style='width:100%;margin-top:25px;border-spacing:0;'>")
                    stringBuilder.AppendLine("<tr>")

                    stringBuilder.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b> Requested Date</b></td>")
                    stringBuilder.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b> Requested Session</b></td>")
                    stringBuilder.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b>Procedure</b></td>")
                    stringBuilder.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b> Remarks</b></td>")
                    stringBuilder.AppendLine("<td style='color: rgb(36, 36, 240); font-size: larger;border-bottom-color:rgb(177, 168, 168);'><b> Stopped Reason</b></td>")
                    stringBuilder.AppendLine("</tr>")
                    For Each dr As DataRow In dtStopReason.Rows

                        stringBuilder.AppendLine("<tr>")
                        If Not IsDBNull(dr("PHY_DATE")) Then

                            date2 = dr("PHY_DATE")
                            If curdate <> date2 Then
                                stringBuilder.AppendLine("<td colspan='5' style='border-bottom-color:white;'></td><tr>")
                                stringBuilder.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top;'>" & CDate(dr("PHY_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "</td><td></td><td></td><td></td><td></td></tr><tr style='height:10px;'><td colspan='5' style='border-bottom-color:white;' ></td></tr><tr><td style='border-bottom-color:white;'></td>")
                                ' Resetting PscDesc on each new date makes the first session of
                                ' every date print again, even if it matches the session that
                                ' closed the previous date.
                                PscDesc = ""
                            Else
                                stringBuilder.AppendLine("<td class='TableData' style='border-bottom-color:white;'></td>")
                            End If

                        End If

                        If Not IsDBNull(dr("PSC_DESC")) Then

                            ' A new session closes the current row with filler cells and starts a
                            ' line that shows the encoded session name. Rows in the same session
                            ' get an empty session cell instead. For example, sessions A, A, B on
                            ' one date print A on the first row and B on the third.
                            If PscDesc <> dr("PSC_DESC") Then
                                stringBuilder.AppendLine("<td colspan='3' style='border-bottom-color:white;' ></td></tr><td style='border-bottom-color:white;'></td><td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top;border-bottom-color:white;height:30px;'>" & HttpUtility.HtmlEncode(dr("PSC_DESC").ToString()) & "</td>")
                                PscDesc = dr("PSC_DESC")
                            Else
                                stringBuilder.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top;border-bottom-color:white;'></td>")
                            End If
                        End If

                        ' A null procedure description writes no cell at all here, so that row has
                        ' one cell fewer than the header.
                        If Not IsDBNull(dr("PDC_DESC")) Then

                            If Not IsDBNull(dr("PHY_STOPDATE")) Then
                                stringBuilder.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top;border-bottom-color:white;height:30px;'>" & HttpUtility.HtmlEncode(dr("PDC_DESC").ToString()) & "   [Stopped Schedule]</td>")
                            Else
                                stringBuilder.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top;border-bottom-color:white;height:30px;'>" & HttpUtility.HtmlEncode(dr("PDC_DESC").ToString()) & "</td>")

                            End If
                        End If

                        ' Remarks may be long, so this cell sets word-wrap and a width limit to
                        ' keep long text inside the table.
                        If Not IsDBNull(dr("PHY_REMARKS")) Then
                            stringBuilder.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top;border-bottom-color:white;width:300px;word-wrap:break-word;max-width:80%;white-space:normal;'>" & HttpUtility.HtmlEncode(dr("PHY_REMARKS").ToString()) & "</td>")

                        Else
                            stringBuilder.AppendLine("<td class='TableData' style='border-bottom-color:white;'></td>")
                        End If

                        ' As in the outpatient table, the stop reason shows only on the first row
                        ' of a date group; later rows on the same date get an empty cell.
                        If Not IsDBNull(dr("PHY_STOPREASON")) Then
                            date2 = dr("PHY_DATE")
                            If curdate <> date2 Then
                                stringBuilder.AppendLine("<td class='TableData' style='font-weight: bold; color :#311515;text-align:justify; white-space:pre-wrap;vertical-align: top;border-bottom-color:white;word-wrap:break-word;max-width:80%;white-space:normal;'>" & HttpUtility.HtmlEncode(dr("PHY_STOPREASON").ToString()) & "</td>")
                            Else
                                stringBuilder.AppendLine("<td class='TableData' style='border-bottom-color:white;'></td>")
                            End If
                        Else
                            stringBuilder.AppendLine("<td class='TableData' style='border-bottom-color:white;'></td>")

                        End If
                        If Not IsDBNull(dr("PHY_DATE")) Then curdate = dr("PHY_DATE")

                    Next
                    stringBuilder.AppendLine("</tr>")
                    stringBuilder.AppendLine("</table>")
                    stringBuilder.AppendLine("</div>")
                End If
            End If

            ' The finished details table, or an empty string, replaces the [Details] token.
            PhysioRequest = PhysioRequest.Replace("[Details]", stringBuilder.ToString())

            stringBuilder.Clear()
            ' Diagnoses are read by PhysioCode alone; a Nothing result or no rows removes the
            ' [Diagnosis] token.
            Dim dtDiagnosis As DataTable = CType(ObjPhysiotherapyBLL.GetPhysioTherapyDiagnosis(Request("PhysioCode")), System.Data.DataTable)

            If Not dtDiagnosis Is Nothing AndAlso dtDiagnosis.Rows.Count > 0 Then
                Dim iRowCount As Integer = 0

                For Each dr As DataRow In dtDiagnosis.Rows

                    ' Only rows after the first open a paragraph, while every row closes one, so
                    ' the first diagnosis is written bare and later ones are wrapped in paragraph
                    ' tags.
                    If iRowCount > 0 Then
                        stringBuilder.AppendLine("<p>")
                    End If


                    If iRowCount = 0 Then
                        If Not IsDBNull(dr("DIAG_DESC")) Then
                            stringBuilder.AppendLine(HttpUtility.HtmlEncode(dr("DIAG_DESC").ToString()))

                        End If
                    Else
                        If Not IsDBNull(dr("DIAG_DESC")) Then
                            stringBuilder.AppendLine(HttpUtility.HtmlEncode(dr("DIAG_DESC").ToString()))
                        End If

                    End If

                    ' Remarks follow the diagnosis text after six non-breaking spaces, which
                    ' indent them on the same line.
                    If Not IsDBNull(dr("PDC_REMARKS")) Then
                        stringBuilder.AppendLine("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & HttpUtility.HtmlEncode(dr("PDC_REMARKS").ToString()))
                    End If
                    stringBuilder.AppendLine("</p>")

                    ' iRowCount decides only whether a paragraph is opened; both diagnosis
                    ' branches above write the same encoded text.
                    iRowCount = iRowCount + 1
                Next

                PhysioRequest = PhysioRequest.Replace("[Diagnosis]", stringBuilder.ToString())
            Else
                PhysioRequest = PhysioRequest.Replace("[Diagnosis]", String.Empty)
            End If

            stringBuilder.Clear()
            ' Only the first row's TREATMENT value is used.
            Dim dtTreatment As DataTable = ObjPhysiotherapyBLL.Physiotherapy(Request("PhysioCode"))
            If Not dtTreatment Is Nothing AndAlso dtTreatment.Rows.Count > 0 Then

                ' Treatment text is inserted without HtmlEncode, so any markup stored in it
                ' renders as HTML.
                stringBuilder.AppendLine(dtTreatment.Rows(0)("TREATMENT").ToString())

                PhysioRequest = PhysioRequest.Replace("[Treatment]", stringBuilder.ToString())
            Else
                PhysioRequest = PhysioRequest.Replace("[Treatment]", String.Empty)
            End If
            ' The filled template becomes the print area only when every step above finished
            ' without an exception.
            PrintAreaDiv.InnerHtml = PhysioRequest


        Catch ex As Exception
            Dim objGenFunction As New GenFunction
            ' The log entry records the method name, the message and the raw request URL. The
            ' exception is not rethrown, so the page still renders without the filled content.
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


End Class
