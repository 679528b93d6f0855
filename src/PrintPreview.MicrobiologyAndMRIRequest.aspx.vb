Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.VisualBasic
Imports System.Text

Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.PdfGenerator
Imports Cylaza.Mediware.GenFunction
Imports System.Web
Imports Cylaza.PatientHistoryDtc
Imports PrintOnline.Lib

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "Microbiology Request"
    ''' <summary>
    ''' Maps a one-letter gender code to its display word. Matching is case-sensitive, so "m", an
    ''' empty string or Nothing (which VB compares as an empty string) fall to the Else branch and
    ''' give "Other", the same text that "O" gives.
    ''' </summary>
    Private Function GetGender(ByVal GenderCode As String) As String
        Select Case GenderCode
            Case "M"
                Return "Male"
            Case "F"
                Return "Female"
            Case "T"
                Return "Transgender"
            Case "O"
                Return "Other"
            Case Else
                Return "Other"
        End Select
    End Function
    ''' <summary>
    ''' Builds the microbiology request print page. It reads an HTML template, fills its bracketed
    ''' placeholders with hospital, patient, doctor and specimen data, and writes the result into
    ''' PrintAreaDiv. When the template asks for it, the same HTML also goes to the PDF generator.
    ''' Every failure inside is caught and logged, so the caller never sees an exception.
    ''' </summary>
    Private Sub LoadMicroBiologyRequest()
        Dim objMicroBiologyBLL As New MicroBiologyBLL
        Dim dtrequest As New DataTable
        Dim htmlstr As String = ""
        Dim objoutput As New System.Text.StringBuilder
        Dim Routinevalue As String = ""
        ' This serial number is shared by both specimen tables below and is not reset between
        ' them. Three ordinary specimens followed by two special ones are numbered 1 to 5.
        Dim slnum As Integer
        Dim objGenFun As GenFunction = New GenFunction
        Dim FlagPDF As String
        FlagPDF = "N"
        objoutput.Append("")
        Try

            Dim objDocBLL As DoctorBLL
            slnum = 0

            ' The template is read from the html folder under the application root. A missing file
            ' makes OpenText throw, and the catch at the end logs it before anything reaches
            ' PrintAreaDiv.
            Dim Strdefoult As String = Server.MapPath("~") & "\html\"
            Dim file As New System.IO.FileInfo((Strdefoult & "MicrobiologyRequest.htm"))
            Dim stream As StreamReader = file.OpenText()

            ' Decoding first turns entity-escaped markup stored in the template file into real
            ' markup before any placeholder is filled.
            htmlstr = Server.HtmlDecode(stream.ReadToEnd)
            stream.Close()
            ' The shared helpers fill hospital and patient fields before the request-specific
            ' placeholders below.
            objGenFun.HospitalInformation(htmlstr, "")
            PatientDetails(htmlstr)
            ' IndexOf returns -1 when the marker is absent and 0 when it opens the template. Only
            ' a PDFFORMAT marker after the first character switches on PDF output.
            If htmlstr.IndexOf("PDFFORMAT") > 0 Then FlagPDF = "Y"
            Dim Doctor As New DoctorDto
            objDocBLL = New DoctorBLL
            Dim objIPCon As IPConsultBLL = New IPConsultBLL
            Dim objCri As Criteria = New Criteria()
            ' Inpatient prints caption the date as the admission date and fill [DoVisit] with the
            ' admission timestamp. Replace swaps every occurrence, so the later [DoVisit]
            ' replacement from the specimen row finds nothing left, and the admission date wins on
            ' this path.
            If Request("Callfrom") = "IP" Then
                Dim drIPAdmiss As DataTable = objIPCon.Get_IPAdmissDetails(Request("IPNo"))
                If drIPAdmiss IsNot Nothing AndAlso drIPAdmiss.Rows.Count > 0 Then
                    ' Only the first admission row is read. CDate throws on a null IPD_DATE, which
                    ' ends the method through the catch.
                    Dim ProgressNoteDate As String = objGenFun.GetDateString(CDate(drIPAdmiss.Rows(0)("IPD_DATE")), "dd/MM/yyyy hh:mm:ss tt")
                    htmlstr = htmlstr.Replace("[capVisitDate]", "Admit Date")
                    htmlstr = htmlstr.Replace("[DoVisit]", ProgressNoteDate)
                End If

            Else
                ' Outpatient prints take the doctor name, qualification and speciality from the
                ' doctor record. The consult type and OPD number come from the doctor's settings.
                ' Both lookups are keyed by the DoCode query value.
                Dim objSettingsBll As New SettingsBLL
                Dim DoctorSettingsDto As New DoctorSettingsDto
                DoctorSettingsDto = objSettingsBll.GetDoctorSettings(Request("DoCode"))
                objCri.Add("DoCode", "=", Request("DoCode"), "")
                ' Only the first matching doctor is used. When none matches, indexing the empty
                ' result throws, the catch logs it, and PrintAreaDiv is left unset.
                Doctor = objDocBLL.Retrieve(objCri)(0)
                htmlstr = htmlstr.Replace("[DoctorName]", Doctor.DocName.ToString)
                htmlstr = htmlstr.Replace("[DocQualification]", Doctor.DocQualification.ToString)
                htmlstr = htmlstr.Replace("[Speciality]", Doctor.Speciality.ToString)
                htmlstr = htmlstr.Replace("[capVisitDate]", "Visit Date")
                ' An empty setting still replaces the placeholder with an empty string, so the
                ' bracketed token never shows on the printout; the OPD number below follows the
                ' same rule.
                If DoctorSettingsDto.DrConsultType <> "" Then
                    htmlstr = htmlstr.Replace("[ConsultType]", DoctorSettingsDto.DrConsultType)
                Else
                    htmlstr = htmlstr.Replace("[ConsultType]", "")
                End If
                If DoctorSettingsDto.DirectOPDNumber <> "" Then
                    htmlstr = htmlstr.Replace("[OPDNumber]", DoctorSettingsDto.DirectOPDNumber)
                Else
                    htmlstr = htmlstr.Replace("[OPDNumber]", "")
                End If
            End If

            Dim sw As New StringWriter()
            Dim htmlTW As New HtmlTextWriter(sw)

            dtrequest.Clear()

            ' The visit number is passed only for outpatient prints. With an IP number, the lookup
            ' gets an empty visit argument and the IP number goes in its own argument.
            If Request("IPNo") <> "" Then
                dtrequest = objMicroBiologyBLL.GetSpecimens(Request("PdCode"), Request("Pt_No"), Request("IPNo"), Request("prslno"), "")
            Else
                dtrequest = objMicroBiologyBLL.GetSpecimens(Request("PdCode"), Request("Pt_No"), Request("IPNo"), Request("prslno"), Request("VisitNo"))
            End If

            ' Header fields come from the first specimen row only. With no rows, these
            ' placeholders stay in the template text.
            If dtrequest IsNot Nothing Then
                If dtrequest.Rows.Count > 0 Then
                    Dim dr As DataRow = dtrequest.Rows(0)
                    ' R, U and E map to Routine, Urgent and Emergency. Any other non-null code
                    ' leaves [Type] as it is.
                    If Not IsDBNull(dr("PMC_REQTYPE")) Then
                        If dr("PMC_REQTYPE") = "R" Then
                            htmlstr = htmlstr.Replace("[Type]", "Routine")
                        ElseIf dr("PMC_REQTYPE") = "U" Then
                            htmlstr = htmlstr.Replace("[Type]", "Urgent")
                        ElseIf dr("PMC_REQTYPE") = "E" Then
                            htmlstr = htmlstr.Replace("[Type]", "Emergency")
                        End If
                    Else
                        htmlstr = htmlstr.Replace("[Type]", "")
                    End If
                    If Not IsDBNull(dr("PMC_CLINICALNOTES")) Then
                        ' Text is HTML-encoded before line breaks become <br /> tags, so typed
                        ' angle brackets print literally while the added tags stay live. CrLf is
                        ' replaced first, so "a" CrLf "b" becomes "a<br />b" with one break rather
                        ' than two.
                        htmlstr = htmlstr.Replace("[ClinicalNotes]", Server.HtmlEncode(dr("PMC_CLINICALNOTES").ToString()).Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />"))
                    Else
                        htmlstr = htmlstr.Replace("[ClinicalNotes]", "")
                    End If

                    If Not IsDBNull(dr("PMC_ANTIBIOTIC")) Then
                        htmlstr = htmlstr.Replace("[Antibiotic]", Server.HtmlEncode(dr("PMC_ANTIBIOTIC").ToString()).Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />"))
                    Else
                        htmlstr = htmlstr.Replace("[Antibiotic]", "")
                    End If

                    If Not IsDBNull(dr("PMD_REQDATE")) Then
                        ' The request date carries minutes and the visit date below carries
                        ' seconds, both on a 12-hour clock with AM/PM.
                        htmlstr = htmlstr.Replace("[ReqDate]", objGenFun.GetDateString(CDate(dr("PMD_REQDATE")), "dd/MM/yyyy hh:mm tt"))
                    Else
                        htmlstr = htmlstr.Replace("[ReqDate]", "")
                    End If

                    If Not IsDBNull(dr("PMD_VSTDATE")) Then
                        htmlstr = htmlstr.Replace("[DoVisit]", objGenFun.GetDateString(CDate(dr("PMD_VSTDATE")), "dd/MM/yyyy hh:mm:ss tt"))
                    Else
                        htmlstr = htmlstr.Replace("[DoVisit]", "")
                    End If
                End If
            End If


            ' Ordinary specimens are listed here: only rows with a non-null Description, each
            ' group under a blue heading row for its SpecimenType.
            Dim objSpecimenOutput As New System.Text.StringBuilder
            objSpecimenOutput.AppendLine("<table class='TableData' style='width:100%;'>")
            objSpecimenOutput.AppendLine("<tr>")
            objSpecimenOutput.AppendLine("<th class='TableHead' align='left' style='width:2%;' >Sl#</th>")
            objSpecimenOutput.AppendLine("<th class='TableHead' align='left' style='width:43%;' >Description</th>")
            objSpecimenOutput.AppendLine("<th class='TableHead' align='left' style='width:40%;'  >Remarks</th>")
            objSpecimenOutput.AppendLine("</tr>")
            Dim Description As String
            ' Select with an empty sort keeps the table's row order, and a heading is written only
            ' when SpecimenType changes. Rows must therefore arrive grouped by type: types A, A,
            ' B, A yield headings A, B, A.
            For Each dr As DataRow In dtrequest.Select("Description is not null", "")
                Description = dr("SpecimenType")
                If Description <> Routinevalue Then
                    Routinevalue = Description
                    objSpecimenOutput.AppendLine("<tr>")
                    objSpecimenOutput.AppendLine("<td class='TableData' style='color:#0063C7;font-weight:bold;' colspan='3' >" & Description & "</td>")
                    objSpecimenOutput.AppendLine("</tr>")
                End If
                slnum = slnum + 1
                objSpecimenOutput.AppendLine("<tr>")
                objSpecimenOutput.AppendLine("<td class='TableData' style='vertical-align: top;'>" & slnum & "</td>")
                ' ProperCase capitalises each word, so "urine culture" prints as "Urine Culture".
                objSpecimenOutput.AppendLine("<td class='TableData' style='white-space: pre-wrap;vertical-align: top;'>" & StrConv(CStr(dr("Description")), VbStrConv.ProperCase) & " </td>")
                ' Convert.ToString turns a DBNull remark into an empty string, which gives an
                ' empty cell.
                objSpecimenOutput.AppendLine("<td  class='TableData'><span Style='white-space: pre-wrap; word-break: break-word;vertical-align: top;' >" & Server.HtmlEncode(Convert.ToString(dr("PMC_REMARKS"))) & "</span></td>")
                objSpecimenOutput.AppendLine("</tr>")
            Next
            objSpecimenOutput.AppendLine("</table>")
            ' The whole table replaces [Specimens] even when no rows matched, leaving just the
            ' header row.
            htmlstr = htmlstr.Replace("[Specimens]", objSpecimenOutput.ToString)

            ' objoutput is reused here for the special specimens: rows with a non-null
            ' SpecialDesc, grouped by SpecialType. A row that carries both Description and
            ' SpecialDesc appears in both tables.
            objoutput.Clear()
            objoutput.AppendLine("<table class='TableData' style='width:100%;'>")
            For Each dr As DataRow In dtrequest.Select("SpecialDesc is not null", "")
                Description = dr("SpecialType")
                If Description <> Routinevalue Then
                    Routinevalue = Description
                    objoutput.AppendLine("<tr>")
                    objoutput.AppendLine("<td class='TableData' style='color:#0063C7;font-weight:bold;' colspan='3' >" & Description & "</td>")
                    objoutput.AppendLine("</tr>")
                End If
                ' Counting continues from the ordinary specimen table rather than restarting at 1.
                slnum = slnum + 1
                objoutput.AppendLine("<tr>")
                objoutput.AppendLine("<td class='TableData' style='vertical-align: top;'>" & slnum & "</td>")
                objoutput.AppendLine("<td class='TableData' style='white-space: pre-wrap;vertical-align: top;'>" & StrConv(CStr(dr("SpecialDesc")), VbStrConv.ProperCase) & " </td>")
                objoutput.AppendLine("<td  class='TableData'><span Style='white-space: pre-wrap; word-break: break-word;vertical-align: top;' >" & Server.HtmlEncode(Convert.ToString(dr("PMC_REMARKS"))) & "</span></td>")
                objoutput.AppendLine("</tr>")
            Next
            objoutput.AppendLine("</table>")
            htmlstr = htmlstr.Replace("[Specialspecimens]", objoutput.ToString)
            objoutput.Clear()
            ' The page shows the filled HTML whether or not a PDF is produced.
            PrintAreaDiv.InnerHtml = htmlstr
            If FlagPDF = "Y" Then
                ' The PDF is built from the same string placed in PrintAreaDiv, and its file name
                ' is built from the pt_no query value.
                Dim gen As New PDFGenerator
                gen.SourceHtmlString = htmlstr
                Dim FName As String = "Prescription_" & Request("pt_no") & ".pdf"
                gen.GenerateAndDownloadPdf(FName, False, False)
                Dim errorstring As String = gen.ErrorString
                ' Trim returns an empty string for Nothing, so a null error string counts as
                ' success. A non-empty one is logged, then thrown and caught just below, where it
                ' is logged a second time with the method name and request URL.
                If Trim(errorstring).Length > 0 Then
                    objGenFun.AddToLogFile("LoadMicroBiologyRequest:" & errorstring, Nothing, "", "")
                    Throw New Exception(errorstring)
                End If
            End If
        Catch ex As Exception
            ' GetCurrentMethod supplies this method's name, and RawUrl records the query string
            ' that drove the lookups.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region
#Region "MRI Request Form"
    ''' <summary>
    ''' Builds the MRI request print page from its template. It fills doctor and settings
    ''' placeholders, request header fields from the first MRI request row, and three study lists
    ''' (routine, special, others) drawn from that request's studies. The output goes to
    ''' PrintAreaDiv and, when the template asks for it, to a PDF.
    ''' </summary>
    Private Sub LoadMRIRequestForm()
        Dim objInv As InvestigationBLL = New InvestigationBLL
        Dim drMri As New DataTable
        Dim dtMriStudies As DataTable
        Dim htmlstr As String = ""
        Dim objoutput As New System.Text.StringBuilder
        Dim Routinevalue As String = ""
        Dim slnum As Integer
        Dim objGenFun As GenFunction = New GenFunction
        Dim FlagPDF As String
        FlagPDF = "N"
        objoutput.Append("")
        Try
            ' An empty two-column table is prepared so the Select calls below still work,
            ' producing empty lists, when no MRI request row is found.
            dtMriStudies = New DataTable
            dtMriStudies.Columns.Add("MRI_TYPE", GetType(String))
            dtMriStudies.Columns.Add("MRI_DESC", GetType(String))
            Dim Strdefoult As String = Server.MapPath("~") & "\html\"
            Dim file As New System.IO.FileInfo((Strdefoult & "MRIRequestForm.htm"))
            Dim stream As StreamReader = file.OpenText()
            htmlstr = Server.HtmlDecode(stream.ReadToEnd)
            stream.Close()
            objGenFun.HospitalInformation(htmlstr, "")
            PatientDetails(htmlstr)
            If htmlstr.IndexOf("PDFFORMAT") > 0 Then FlagPDF = "Y"
            Dim Doctor As New DoctorDto
            Dim objDocBLL As New DoctorBLL
            Dim objIPCon As IPConsultBLL = New IPConsultBLL
            Dim objCri As Criteria = New Criteria()
            Dim objSettingsBll As New SettingsBLL
            Dim DoctorSettingsDto As New DoctorSettingsDto
            DoctorSettingsDto = objSettingsBll.GetDoctorSettings(Request("DoCode"))
            objCri.Add("DoCode", "=", Request("DoCode"), "")
            Doctor = objDocBLL.Retrieve(objCri)(0)
            htmlstr = htmlstr.Replace("[DoctorName]", Doctor.DocName.ToString)
            htmlstr = htmlstr.Replace("[DocQualification]", Doctor.DocQualification.ToString)
            htmlstr = htmlstr.Replace("[Speciality]", Doctor.Speciality.ToString)
            ' There is no inpatient branch here: the date caption is always "Date" and the doctor
            ' always comes from DoCode.
            htmlstr = htmlstr.Replace("[capVisitDate]", "Date")
            If DoctorSettingsDto.DrConsultType <> "" Then
                htmlstr = htmlstr.Replace("[ConsultType]", DoctorSettingsDto.DrConsultType)
            Else
                htmlstr = htmlstr.Replace("[ConsultType]", "")
            End If
            If DoctorSettingsDto.DirectOPDNumber <> "" Then
                htmlstr = htmlstr.Replace("[OPDNumber]", DoctorSettingsDto.DirectOPDNumber)
            Else
                htmlstr = htmlstr.Replace("[OPDNumber]", "")
            End If
            Dim sw As New StringWriter()
            Dim htmlTW As New HtmlTextWriter(sw)
            drMri.Clear()
            ' The request is looked up by patient, doctor and visit number. Only its first row is
            ' used, and that row's MR_SLNO keys the study lookup that replaces the empty table.
            drMri = objInv.GetMRIRequest(Request("pt_no"), Request("DoCode"), Request("VisitNo"))
            If drMri IsNot Nothing Then
                If drMri.Rows.Count > 0 Then
                    dtMriStudies = objInv.GetMRIStudies(drMri.Rows(0)("MR_SLNO"))
                    Dim dr As DataRow = drMri.Rows(0)
                    If Not IsDBNull(dr("Diagnosis")) Then
                        ' Diagnosis and history are encoded before line breaks become <br /> tags,
                        ' so stored markup prints as text.
                        htmlstr = htmlstr.Replace("[Diagnosis]", Server.HtmlEncode(dr("Diagnosis").ToString()).Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />"))
                    Else
                        htmlstr = htmlstr.Replace("[Diagnosis]", "")
                    End If
                    If Not IsDBNull(dr("MR_HISTORY")) Then
                        htmlstr = htmlstr.Replace("[History]", Server.HtmlEncode(dr("MR_HISTORY").ToString()).Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />"))
                    Else
                        htmlstr = htmlstr.Replace("[History]", "")
                    End If
                    If Not IsDBNull(dr("MR_REQDATE")) Then
                        ' Request and visit dates print as day/month/year only, while the
                        ' appointment date keeps the time with seconds.
                        htmlstr = htmlstr.Replace("[ReqDate]", objGenFun.GetDateString(CDate(dr("MR_REQDATE")), "dd/MM/yyyy"))
                    Else
                        htmlstr = htmlstr.Replace("[ReqDate]", "")
                    End If
                    If Not IsDBNull(dr("VSD_DATE")) Then
                        htmlstr = htmlstr.Replace("[DoVisit]", objGenFun.GetDateString(CDate(dr("VSD_DATE")), "dd/MM/yyyy"))
                    Else
                        htmlstr = htmlstr.Replace("[DoVisit]", "")
                    End If
                    If Not IsDBNull(dr("MR_APPDATE")) Then
                        htmlstr = htmlstr.Replace("[AppDate]", objGenFun.GetDateString(CDate(dr("MR_APPDATE")), "dd/MM/yyyy hh:mm:ss tt"))
                    Else
                        htmlstr = htmlstr.Replace("[AppDate]", "")
                    End If
                    If Not IsDBNull(dr("METTALICIMPLANT")) Then
                        ' "Y" prints Yes and any other non-null value prints No. A null leaves the
                        ' field blank.
                        htmlstr = htmlstr.Replace("[Implants]", IIf(dr("METTALICIMPLANT") = "Y", "Yes", "No"))
                    Else
                        htmlstr = htmlstr.Replace("[Implants]", "")
                    End If
                End If
            End If

            Dim objRoutineOutput As New System.Text.StringBuilder
            Dim objSpecialOutput As New System.Text.StringBuilder
            Dim objOthersOutput As New System.Text.StringBuilder

            objRoutineOutput.AppendLine("<table id='tblRoutine'  style='width:100%;'>")
            ' Routine studies are the type R rows, sorted alphabetically by MRI_DESC and
            ' proper-cased for display.
            For Each dr As DataRow In dtMriStudies.Select("MRI_TYPE='R'", "MRI_DESC")
                objRoutineOutput.AppendLine("<tr>")
                objRoutineOutput.AppendLine("<td  style='white-space: pre-wrap;vertical-align: top;'>" & StrConv(CStr(dr("MRI_DESC")), VbStrConv.ProperCase) & " </td>")
                objRoutineOutput.AppendLine("</tr>")
            Next
            ' The free-text OTHERS value from the request row is appended to the routine list,
            ' encoded and with line breaks turned into <br />. This happens only when a request
            ' row exists and the value is not null.
            If drMri IsNot Nothing AndAlso drMri.Rows.Count > 0 AndAlso Not IsDBNull(drMri.Rows(0)("OTHERS")) Then
                objRoutineOutput.AppendLine("<tr>")
                objRoutineOutput.AppendLine("<td class='TableData' style='white-space: pre-wrap;vertical-align: top;'>" & Server.HtmlEncode(drMri.Rows(0)("OTHERS").ToString()).Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />") & " </td>")
                objRoutineOutput.AppendLine("</tr>")
            End If
            ' Each list ends with an empty row, so an empty list still yields a table with one
            ' blank cell.
            objRoutineOutput.AppendLine("<tr>")
            objRoutineOutput.AppendLine("<td></td>")
            objRoutineOutput.AppendLine("</tr>")
            objRoutineOutput.AppendLine("</table>")
            htmlstr = htmlstr.Replace("[ROUTINE]", objRoutineOutput.ToString)

            objSpecialOutput.Clear()
            objSpecialOutput.AppendLine("<table id='tblSpecial'style='width:100%;'>")
            ' Special studies are the type S rows, with the same layout and sort as the routine
            ' list.
            For Each dr As DataRow In dtMriStudies.Select("MRI_TYPE='S'", "MRI_DESC")
                objSpecialOutput.AppendLine("<tr>")
                objSpecialOutput.AppendLine("<td style='white-space: pre-wrap;vertical-align: top;'>" & StrConv(CStr(dr("MRI_DESC")), VbStrConv.ProperCase) & " </td>")
                objSpecialOutput.AppendLine("</tr>")
            Next
            objSpecialOutput.AppendLine("<tr>")
            objSpecialOutput.AppendLine("<td></td>")
            objSpecialOutput.AppendLine("</tr>")
            objSpecialOutput.AppendLine("</table>")
            htmlstr = htmlstr.Replace("[SPECIAL]", objSpecialOutput.ToString)
            objSpecialOutput.Clear()
            objOthersOutput.Clear()
            objOthersOutput.AppendLine("<table id='tblOthers' style='width:100%;'>")
            ' Type O studies fill [OTHERS]. Study rows of any other type appear in none of the
            ' three lists.
            For Each dr As DataRow In dtMriStudies.Select("MRI_TYPE='O'", "MRI_DESC")
                objOthersOutput.AppendLine("<tr>")
                objOthersOutput.AppendLine("<td style='white-space: pre-wrap;vertical-align: top;'>" & StrConv(CStr(dr("MRI_DESC")), VbStrConv.ProperCase) & " </td>")
                objOthersOutput.AppendLine("</tr>")
            Next
            objOthersOutput.AppendLine("<tr>")
            objOthersOutput.AppendLine("<td></td>")
            objOthersOutput.AppendLine("</tr>")
            objOthersOutput.AppendLine("</table>")
            htmlstr = htmlstr.Replace("[OTHERS]", objOthersOutput.ToString)
            objOthersOutput.Clear()
            PrintAreaDiv.InnerHtml = htmlstr
            If FlagPDF = "Y" Then
                Dim gen As New PDFGenerator
                gen.SourceHtmlString = htmlstr
                ' The PDF name is built from the pt_no query value. Errors follow the same
                ' log-then-throw path, ending in the catch below.
                Dim FName As String = "MRIRequest_" & Request("pt_no") & ".pdf"
                gen.GenerateAndDownloadPdf(FName, False, False)
                Dim errorstring As String = gen.ErrorString
                If Trim(errorstring).Length > 0 Then
                    objGenFun.AddToLogFile("LoadMRIRequestForm:" & errorstring, Nothing, "", "")
                    Throw New Exception(errorstring)
                End If
            End If
        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region
End Class
