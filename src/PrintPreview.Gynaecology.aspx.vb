' Builds a printable gynaecology summary for one patient. It loads an HTML template from the
' site's html folder, fills its bracketed placeholders with patient, doctor, print and visit
' details, and puts generated HTML tables at [Details]. GynecologyPrint does the work in a fixed
' order: template, hospital and patient header, doctor header, visit date, then one table per
' record returned by GynecologyBLL. The EntryFrom query value decides which records are fetched: a
' date range, all visits, or a single visit. EncodeCell HTML-encodes database cells and maps
' Nothing and DBNull to an empty string. The finished markup is assigned to PrintAreaDiv; on an
' exception the error is logged and that assignment does not happen.
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Data
Imports System.Text
Imports System.IO
Imports System.Globalization
Imports System.Globalization.CultureInfo
Imports System.Web.UI
Imports System.Resources
Imports System.Web
Imports System.Web.Caching


Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "Gynaecology"
    ''' <summary>
    ''' Renders the gynaecology summary into PrintAreaDiv. The patient header is looked up from the
    ''' PT_NO query value, not from ptno; ptno, visitno, opnkey and docode drive the record query,
    ''' and docode is the fallback doctor code. The page argument is not read here. Every step runs
    ''' inside one Try, so a failure anywhere leaves PrintAreaDiv unassigned and only writes a log
    ''' entry.
    ''' </summary>
    Private Sub GynecologyPrint(ByVal ptno As String, ByVal visitno As String, ByVal docode As String, ByVal page As String, ByVal opnkey As String)
        Dim BLL As New GynecologyBLL
        Dim dt As New DataTable
        Dim PBLL As New PatientBLL
        Dim GenFunction As New GenFunction
        Dim Criteria As New Criteria
        Dim DoctorDto As New DoctorDto
        Dim DoctorBLL As New DoctorBLL
        Dim AppointmentBLL As New AppointmentBLL
        Dim strTemplate As String = ""
        ' Holds the docode argument so it can serve as the fallback doctor code when the DoCode
        ' query value is absent.
        Dim doctorname As String = docode
        Dim speciality As String
        Dim qualification As String
        Dim department As String
        Dim AgeText As String = ""
        Dim visitdate As String = ""
        Dim apntdate As String = ""
        ' Collects the per-record tables that replace [Details]. Because it starts empty, a query
        ' with no rows blanks that placeholder instead of leaving it visible.
        Dim sb As New StringBuilder()
        sb.Append("")
        Dim count As Integer = 1
        Dim snodate As Date = Nothing
        Dim visitdate1 As DateTime = Nothing
        Dim fromdate As DateTime = Nothing
        Dim todate As New DateTime
        Dim sr As StreamReader
        Try
            ' Clears and hides the page's own title so that only the title inside the template
            ' shows on the printout.
            spTitle.InnerText = ""
            divtitle.Visible = False
            ' The template path is the application root from Server.MapPath("~") with "\html\"
            ' appended. The file is read whole and HTML-decoded, so entity-encoded placeholders in
            ' the file become literal text that the Replace calls below can match.
            Dim local As String = String.Concat(Server.MapPath("~"), "\html\")
            Dim fil1 As FileInfo = New FileInfo(local & "Gynecology.html")
            sr = fil1.OpenText()
            strTemplate = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            ' Runs before any patient data is inserted, with the template passed in and an empty
            ' second argument.
            GenFunction.HospitalInformation(strTemplate, "")
            strTemplate = strTemplate.Replace("[TITLE]", "Gynecology Summary")
            ' Only the first returned row is used. If no patient row comes back, the patient
            ' placeholders stay unreplaced in the output.
            dt = PBLL.GetPatientById(Request("PT_NO"), "", "", "", "")
            If dt.Rows.Count > 0 Then
                strTemplate = strTemplate.Replace("[PatientID]", EncodeCell(dt.Rows(0)("PT_NO")))
                ' vbProperCase capitalises the first letter of each word and lowercases the rest,
                ' so a stored "JANE DOE" prints as "Jane Doe".
                strTemplate = strTemplate.Replace("[PatientName]", HttpUtility.HtmlEncode(StrConv(dt.Rows(0)("PTC_PTNAME"), vbProperCase)))

                ' A comma is placed between the two address lines only when both are non-null;
                ' otherwise the lines are joined with no separator, and a DBNull line contributes
                ' an empty string through ToString.
                If Not IsDBNull(dt.Rows(0)("PTC_LOADD1")) And Not IsDBNull(dt.Rows(0)("PTC_LOADD2")) Then
                    strTemplate = strTemplate.Replace("[Address1]", HttpUtility.HtmlEncode(dt.Rows(0)("PTC_LOADD1").ToString() & "," & dt.Rows(0)("PTC_LOADD2").ToString()))
                Else
                    strTemplate = strTemplate.Replace("[Address1]", HttpUtility.HtmlEncode(dt.Rows(0)("PTC_LOADD1").ToString() & dt.Rows(0)("PTC_LOADD2").ToString()))
                End If

                ' Same joining rule as Address1, applied to the third and fourth address lines.
                If Not IsDBNull(dt.Rows(0)("PTC_LOADD3")) And Not IsDBNull(dt.Rows(0)("PTC_LOADD4")) Then
                    strTemplate = strTemplate.Replace("[Address2]", HttpUtility.HtmlEncode(dt.Rows(0)("PTC_LOADD3").ToString() & "," & dt.Rows(0)("PTC_LOADD4").ToString()))
                Else
                    strTemplate = strTemplate.Replace("[Address2]", HttpUtility.HtmlEncode(dt.Rows(0)("PTC_LOADD3").ToString() & dt.Rows(0)("PTC_LOADD4").ToString()))
                End If

                strTemplate = strTemplate.Replace("[Sex]", GetGender(dt.Rows(0)("PTC_SEX")))

                ' Expands the unit letters in the stored age text one by one, for example "32Y"
                ' becomes "32Years" and "1Y 4M" becomes "1Years 4Months". The order is safe
                ' because none of the inserted words contains an uppercase Y, M or D that a later
                ' Replace could hit.
                AgeText = dt.Rows(0)("PtAge").ToString()
                AgeText = AgeText.Replace("Y", "Years")
                AgeText = AgeText.Replace("M", "Months")
                AgeText = AgeText.Replace("D", "Days")
                strTemplate = strTemplate.Replace("[Age]", AgeText)

            End If
            ' Stamps the current server time as day/month/year followed by 12-hour time and an
            ' AM/PM marker, using the invariant culture so the format does not change with the
            ' server locale.
            strTemplate = strTemplate.Replace("[PrintDate]", Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", InvariantCulture))
            strTemplate = strTemplate.Replace("[UserName]", StrConv(Session("UserName"), vbProperCase))


            strTemplate = strTemplate.Replace("[PrintDate]", Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", InvariantCulture))
            strTemplate = strTemplate.Replace("[UserName]", StrConv(Session("UserName"), vbProperCase))


            ' A DoCode query value takes priority over the docode argument. Len returns 0 for a
            ' missing value, so an absent parameter falls through to the next branch. Retrieve's
            ' first result is used. In this branch the doctor name is printed as stored, without a
            ' prefix.
            If Len(Request("DoCode")) > 0 Then
                Criteria.Add("DoCode", "=", Request("DoCode"), "")
                DoctorDto = DoctorBLL.Retrieve(Criteria)(0)
                strTemplate = strTemplate.Replace("[DoctorName]", HttpUtility.HtmlEncode(DoctorDto.DocName.ToString()))
                strTemplate = strTemplate.Replace("[DocQualification]", HttpUtility.HtmlEncode(DoctorDto.DocQualification.ToString()))
                strTemplate = strTemplate.Replace("[Speciality]", HttpUtility.HtmlEncode(DoctorDto.Speciality.ToString()))
                ' The department is proper-cased and given a prefix, for example "GYNAECOLOGY"
                ' prints as "Department of Gynaecology".
                strTemplate = strTemplate.Replace("[Department]", HttpUtility.HtmlEncode("Department of " & StrConv(DoctorDto.DepartmentName.ToString(), vbProperCase)))

            ElseIf Len(doctorname) > 0 Then
                Criteria.Add("DoCode", "=", doctorname, "")
                DoctorDto = DoctorBLL.Retrieve(Criteria)(0)
                strTemplate = strTemplate.Replace("[DoctorName]", HttpUtility.HtmlEncode("Dr." & DoctorDto.DocName.ToString()))
                strTemplate = strTemplate.Replace("[DocQualification]", HttpUtility.HtmlEncode(DoctorDto.DocQualification.ToString()))
                strTemplate = strTemplate.Replace("[Speciality]", HttpUtility.HtmlEncode(DoctorDto.Speciality.ToString()))
                strTemplate = strTemplate.Replace("[Department]", HttpUtility.HtmlEncode("Department of " & StrConv(DoctorDto.DepartmentName.ToString(), vbProperCase)))
            Else
                ' With no doctor code at all, a client-side script hides the element with id
                ' hideAbleDRLbl and all four doctor placeholders are blanked.
                Dim genfn As New GenFunction
                genfn.RunScript(Me, "$('#hideAbleDRLbl').hide()", True)
                strTemplate = strTemplate.Replace("[DoctorName]", "")
                strTemplate = strTemplate.Replace("[DocQualification]", "")
                strTemplate = strTemplate.Replace("[Speciality]", "")
                strTemplate = strTemplate.Replace("[Department]", "")
            End If


            ' Called once the hospital, patient and doctor fields are filled and before the visit
            ' date and details are inserted.
            PatientDetails(strTemplate)
            ' The VisitDate query value is parsed as dd/MM/yyyy into visitdate1 and written back
            ' in the same pattern with the invariant culture. When the value is absent, [DoVisit]
            ' is blanked.
            If Request("VisitDate") <> Nothing AndAlso Request("VisitDate") <> "" Then
                GenFunction.ConvertToDate(Request("VisitDate"), visitdate1, "dd/MM/yyyy")
                strTemplate = strTemplate.Replace("[DoVisit]", visitdate1.ToString("dd/MM/yyyy", InvariantCulture))
            Else
                strTemplate = strTemplate.Replace("[DoVisit]", "")
            End If


            ' DSEARCH fetches records between the FromD and ToD query dates, each parsed as
            ' dd/MM/yyyy. VIEWALL calls the same method with Nothing for both dates. Any other
            ' value, including none, fetches the single visit identified by visitno and opnkey.
            ' All three paths filter by docode.
            If Request("EntryFrom") = "DSEARCH" Then
                GenFunction.ConvertToDate(Request("FromD"), fromdate, "dd/MM/yyyy")
                GenFunction.ConvertToDate(Request("ToD"), todate, "dd/MM/yyyy")
                dt = BLL.GetGynacDataByDate(ptno, fromdate, todate, docode)
            ElseIf Request("EntryFrom") = "VIEWALL" Then
                dt = BLL.GetGynacDataByDate(ptno, Nothing, Nothing, docode)
            Else
                dt = BLL.GetGynacData(ptno, visitno, opnkey, docode)
            End If

            Dim i As Integer

            If dt.Rows.Count > 0 Then

                For i = 0 To dt.Rows.Count - 1
                    ' The multi-record modes can return several visits, so each table is headed
                    ' with its own VSD_DATE, or with an empty heading when that date is DBNull.
                    ' Single-visit output has no per-record heading.
                    If Request("EntryFrom") = "DSEARCH" Or Request("EntryFrom") = "VIEWALL" Then
                        sb.AppendLine("<br/><br/><div class='SubText'>" & If(IsDBNull(dt.Rows(i)("VSD_DATE")), "", CDate(dt.Rows(i)("VSD_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)) & "</div><br />")
                    End If
                    ' Each record gets its own table. Every row in it is added only when its
                    ' column is non-null, so empty fields leave no blank label.
                    sb.AppendLine("<table style='width:80%;margin-top:10px;'>")

                    If Not IsDBNull(dt.Rows(i)("OPC_COMPLAINT")) Then
                        sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Complaint </td><td style='vertical-align:top;'>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("OPC_COMPLAINT")) & "</td></tr>")
                    End If

                    ' The OPC_OUTSIDEINV column prints under the label History of Present
                    ' Complaints, and CURRMEDI prints under Past Medical History.
                    If Not IsDBNull(dt.Rows(i)("OPC_OUTSIDEINV")) Then
                        sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>History of Present Complaints </td><td style='vertical-align:top;'>:</td><td style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("OPC_OUTSIDEINV")) & "</td></tr>")
                    End If

                    If Not IsDBNull(dt.Rows(i)("CURRMEDI")) Then
                        sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Past Medical History </td><td style='vertical-align:top;'>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("CURRMEDI")) & "</td></tr>")
                    End If

                    If Not IsDBNull(dt.Rows(i)("GYC_FINDINGS")) Then
                        sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Findings </td><td style='vertical-align:top;'>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("GYC_FINDINGS")) & "</td></tr>")
                    End If

                    If Not IsDBNull(dt.Rows(i)("GYC_MEDICINES")) Then
                        sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Medicines </td><td style='vertical-align:top;'>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("GYC_MEDICINES")) & "</td></tr>")
                    End If

                    ' The Obst History heading appears only if at least one of its five columns is
                    ' non-null, and each of those columns is then printed on its own row.
                    If Not IsDBNull(dt.Rows(i)("G_VALUE")) Or Not IsDBNull(dt.Rows(i)("A_VALUE")) Or Not IsDBNull(dt.Rows(i)("P_VALUE")) Or Not IsDBNull(dt.Rows(i)("ALIVE")) Or Not IsDBNull(dt.Rows(i)("OBST_OTHERS")) Then
                        sb.AppendLine("<tr><td colspan='3'><div class='PrintSubTitle'>Obst History</div></td></tr>")

                        If Not IsDBNull(dt.Rows(i)("G_VALUE")) Then
                            sb.AppendLine("<tr><td style='width:25%;'>G</td><td>:</td><td>" & EncodeCell(dt.Rows(i)("G_VALUE")) & "</td></tr>")
                        End If
                        If Not IsDBNull(dt.Rows(i)("A_VALUE")) Then
                            sb.AppendLine("<tr><td style='width:25%;'>A</td><td>:</td><td>" & EncodeCell(dt.Rows(i)("A_VALUE")) & "</td></tr>")
                        End If
                        If Not IsDBNull(dt.Rows(i)("P_VALUE")) Then
                            sb.AppendLine("<tr><td style='width:25%;'>P</td><td>:</td><td>" & EncodeCell(dt.Rows(i)("P_VALUE")) & "</td></tr>")
                        End If
                        If Not IsDBNull(dt.Rows(i)("ALIVE")) Then
                            sb.AppendLine("<tr><td style='width:25%;'>Alive</td><td>:</td><td>" & EncodeCell(dt.Rows(i)("ALIVE")) & "</td></tr>")
                        End If
                        If Not IsDBNull(dt.Rows(i)("OBST_OTHERS")) Then
                            sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Others</td><td>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("OBST_OTHERS")) & "</td></tr>")
                        End If

                    End If

                    ' Unlike the other section headings, this one is written for every record,
                    ' even when none of the fields below it have values.
                    sb.AppendLine("<tr><td colspan='3'><div class='PrintSubTitle'>Gynecology History</div></td></tr>")


                    If Not IsDBNull(dt.Rows(i)("MS_CODE")) Then
                        Dim MARTSTS As String = ""
                        ' The lookup result is checked for DBNull and mapped to an empty string.
                        ' IIf evaluates both of its branches, so the lookup runs twice either way.
                        MARTSTS = IIf(IsDBNull(BLL.GetMarritalstatus(dt.Rows(i)("MS_CODE"))), "", BLL.GetMarritalstatus(dt.Rows(i)("MS_CODE")))
                        sb.AppendLine("<tr><td style='width:25%;'>Marital Status</td><td>:</td><td>" & HttpUtility.HtmlEncode(MARTSTS) & "</td></tr>")
                    End If

                    If Not IsDBNull(dt.Rows(i)("MENSUS")) Then
                        sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Mensus</td><td>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("MENSUS")) & "</td></tr>")
                    End If

                    If Not IsDBNull(dt.Rows(i)("LMP")) Then
                        ' The outer check already excludes DBNull, so the inner IIf always takes
                        ' the date branch and formats LMP as dd/MM/yyyy.
                        sb.AppendLine("<tr><td>L M P </td><td>:</td><td>" & IIf(IsDBNull(dt.Rows(i)("LMP")), "", CDate(dt.Rows(i)("LMP")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)) & "</td></tr>")
                    End If

                    If Not IsDBNull(dt.Rows(i)("CONTACEPTION")) Then
                        sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Contraception</td><td>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("CONTACEPTION")) & "</td></tr>")
                    End If

                    If Not IsDBNull(dt.Rows(i)("PGH_OTHERS")) Then
                        sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Others</td><td>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("PGH_OTHERS")) & "</td></tr>")
                    End If


                    ' The Remarks heading and its single row are written together, only when
                    ' SPECIAL_COMMENTS has a value.
                    If Not IsDBNull(dt.Rows(i)("SPECIAL_COMMENTS")) Then
                        sb.AppendLine("<tr><td colspan='3'><div class='PrintSubTitle'>Remarks</div></td></tr>")
                        sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Remarks</td><td style='vertical-align:top;'>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("SPECIAL_COMMENTS")) & "</td></tr>")
                    End If


                    ' The heading appears when any of the four columns has a value. PLAN_TREATMENT
                    ' prints under the label Past Surgical History, and OTHER_REPORTS under
                    ' Previous Investigation Reports.
                    If Not IsDBNull(dt.Rows(i)("LOCALEXAM")) Or Not IsDBNull(dt.Rows(i)("PLAN_TREATMENT")) Or Not IsDBNull(dt.Rows(i)("OTHER_REPORTS")) Or Not IsDBNull(dt.Rows(i)("US_FINDINGS")) Then
                        sb.AppendLine("<tr><td colspan='3'><div class='PrintSubTitle'>History & Findings</div></td></tr>")

                        If Not IsDBNull(dt.Rows(i)("LOCALEXAM")) Then
                            sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Local Exam</td><td style='vertical-align:top;'>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("LOCALEXAM")) & "</td></tr>")
                        End If
                        If Not IsDBNull(dt.Rows(i)("PLAN_TREATMENT")) Then
                            sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Past Surgical History</td><td style='vertical-align:top;'>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("PLAN_TREATMENT")) & "</td></tr>")
                        End If
                        If Not IsDBNull(dt.Rows(i)("OTHER_REPORTS")) Then
                            sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Previous Investigation Reports</td><td style='vertical-align:top;'>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("OTHER_REPORTS")) & "</td></tr>")
                        End If
                        If Not IsDBNull(dt.Rows(i)("US_FINDINGS")) Then
                            sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Ultrasound Findings</td><td style='vertical-align:top;'>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("US_FINDINGS")) & "</td></tr>")
                        End If

                    End If

                    ' The Family History heading is conditional on the four columns below it, in
                    ' the same way as the Obst History group.
                    If Not IsDBNull(dt.Rows(i)("DM")) Or Not IsDBNull(dt.Rows(i)("HT")) Or Not IsDBNull(dt.Rows(i)("MALIGNANCY")) Or Not IsDBNull(dt.Rows(i)("FH_OTHERS")) Then
                        sb.AppendLine("<tr><td colspan='3'><div class='PrintSubTitle'>Family History</div></td></tr>")

                        If Not IsDBNull(dt.Rows(i)("DM")) Then
                            sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Diabetes Mellitus</td><td>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("DM")) & "</td></tr>")
                        End If
                        If Not IsDBNull(dt.Rows(i)("HT")) Then
                            sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Hypertension</td><td>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("HT")) & "</td></tr>")
                        End If
                        If Not IsDBNull(dt.Rows(i)("MALIGNANCY")) Then
                            sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Malignancy</td><td>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("MALIGNANCY")) & "</td></tr>")
                        End If
                        If Not IsDBNull(dt.Rows(i)("FH_OTHERS")) Then
                            sb.AppendLine("<tr><td style='width:25%;vertical-align:top;'>Others</td><td>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("FH_OTHERS")) & "</td></tr>")
                        End If
                    End If

                    ' The Social History heading appears if any of its five columns is non-null.
                    ' Blood Group and Rh rows are narrow, and the free-text rows wrap.
                    If Not IsDBNull(dt.Rows(i)("BLOOD_DISORDER")) Or Not IsDBNull(dt.Rows(i)("BLOOD_GROUP")) Or Not IsDBNull(dt.Rows(i)("RH")) Or Not IsDBNull(dt.Rows(i)("SMOKING")) Or Not IsDBNull(dt.Rows(i)("SH_OTHERS")) Then
                        sb.AppendLine("<tr><td colspan='3'><div class='PrintSubTitle'>Social History</div></td></tr>")

                        If Not IsDBNull(dt.Rows(i)("BLOOD_DISORDER")) Then
                            sb.AppendLine("<tr><td style='vertical-align:top;'>Blood Disorder</td><td style='vertical-align:top;'>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("BLOOD_DISORDER")) & "</td></tr>")
                        End If
                        If Not IsDBNull(dt.Rows(i)("BLOOD_GROUP")) Then
                            sb.AppendLine("<tr><td style='width:25%;'>Blood Group</td><td style='vertical-align:top;'>:</td><td>" & EncodeCell(dt.Rows(i)("BLOOD_GROUP")) & "</td></tr>")
                        End If
                        If Not IsDBNull(dt.Rows(i)("RH")) Then
                            sb.AppendLine("<tr><td style='width:25%;'>Rh</td><td style='vertical-align:top;'>:</td><td>" & EncodeCell(dt.Rows(i)("RH")) & "</td></tr>")
                        End If
                        If Not IsDBNull(dt.Rows(i)("SMOKING")) Then
                            sb.AppendLine("<tr><td style='vertical-align:top;'>Smoking</td><td style='vertical-align:top;'>:</td><td  style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("SMOKING")) & "</td></tr>")
                        End If
                        If Not IsDBNull(dt.Rows(i)("SH_OTHERS")) Then
                            sb.AppendLine("<tr><td style='vertical-align:top;'>Others</td><td style='vertical-align:top;'>:</td><td style='word-wrap:break-word;max-width:80%;white-space:normal;vertical-align:top;'>" & EncodeCell(dt.Rows(i)("SH_OTHERS")) & "</td></tr>")
                        End If
                    End If

                    sb.AppendLine("</table>")
                Next
            End If
            ' Puts all generated tables into the template in one replacement. The builder is then
            ' cleared because its content has already been copied into strTemplate.
            strTemplate = strTemplate.Replace("[Details]", sb.ToString)
            sb.Clear()
            sb.Clear()
            ' Assigning InnerHtml is the last step in the Try, so the print area only receives a
            ' fully built page.
            PrintAreaDiv.InnerHtml = strTemplate
        Catch ex As Exception
            ' Logs the method name, the exception message and the raw request URL together with
            ' the exception object. Nothing is rethrown, so the request completes without the
            ' summary.
            Dim GenFunc As New GenFunction
            GenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                                 "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Turns a database cell into HTML-safe text: Nothing and DBNull give an empty string, and any
    ''' other value goes through CStr and is then HTML-encoded, so "a&lt;b" becomes "a&amp;lt;b".
    ''' Most cell output in GynecologyPrint goes through this helper.
    ''' </summary>
    Private Shared Function EncodeCell(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return HttpUtility.HtmlEncode(CStr(value))
    End Function
#End Region


End Class
