Imports System.Drawing
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.PdfGenerator
Imports System.IO
Imports System.Web.UI

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page


#Region "Immunization Details"

    ''' <summary>
    ''' Builds the immunization print view. It reads the ImmunizationSlip.html template and fills
    ''' the hospital, patient, doctor and visit-date placeholders. It then renders the vaccine
    ''' schedule as a table into [Details] and puts the result in PrintAreaDiv. Any exception is
    ''' logged and swallowed.
    ''' </summary>
    Private Sub LoadImmunizationDetails()
        Dim objImmunizationDtl As New ImmunizationBLL()
        Dim objDtImmunization As New DataTable()
        Dim strImmunization As String = ""
        Dim FrmDate As DateTime
        Dim sbPatientDetails As New System.Text.StringBuilder()
        Dim objGenFun As New GenFunction()
        Dim reader As StreamReader
        Dim strFilePath As String = ""
        Dim OldAge As String = ""
        Dim AgeRowSpan As Integer = 0
        sbPatientDetails.Append("")
        Try
            spTitle.InnerText = "Immunization"
            strFilePath = Server.MapPath("~") & "\html\"
            Dim di As New System.IO.FileInfo(strFilePath & "ImmunizationSlip.html")
            reader = di.OpenText()
            ' The template is HTML-decoded after reading, so encoded markup in the file becomes
            ' real tags before any placeholder is replaced.
            strImmunization = Server.HtmlDecode(reader.ReadToEnd)
            reader.Close()

            objGenFun.HospitalInformation(strImmunization)
            PatientDetails(strImmunization)

            '----------------------------Doctor Related Changes[Start]-----------------------------'
            Dim docDto As New DoctorDto
            Dim docBll As New DoctorBLL
            Dim critObj As New Criteria
            ' Doctor placeholders are replaced only when a Docode is passed; otherwise
            ' [DoctorName], [DocQualification] and [Speciality] stay in the output as literal
            ' text.
            If Request("Docode") <> Nothing Then
                critObj.Add("DoCode", "=", Request("Docode"))
                ' Takes the first matching doctor record; an empty result makes the index throw,
                ' and the Catch below logs it with nothing rendered.
                docDto = docBll.Retrieve(critObj)(0)
                strImmunization = strImmunization.Replace("[DoctorName]", docDto.DocName.ToString)
                strImmunization = strImmunization.Replace("[DocQualification]", docDto.DocQualification.ToString())
                strImmunization = strImmunization.Replace("[Speciality]", docDto.Speciality.ToString())


            End If

            '----------------------------Doctor Related Changes[End]-----------------------------'

            '----------------------------Date Related Changes[Start]-----------------------------'
            If (Not Request("VisitDate") Is Nothing) AndAlso Request("VisitDate") <> "" Then
                ' The visit date is read as dd/MM/yyyy and written back in the same pattern with
                ' the invariant culture, so a day-first value such as 5 March stays day-first
                ' whatever the server culture is.
                objGenFun.ConvertToDate(Request("VisitDate"), FrmDate, "dd/MM/yyyy")
                strImmunization = strImmunization.Replace("[DoVisit]", FrmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            Else
                ' Without a visit date the placeholder is blanked rather than left in the output.
                strImmunization = strImmunization.Replace("[DoVisit]", "")
            End If
            '----------------------------Date Related Changes[End]-----------------------------'
            sbPatientDetails.Clear()
            Dim sw As New StringWriter()
            Dim htmlTW As New HtmlTextWriter(sw)
            objDtImmunization.Clear()
            ' Mode "PR" ignores the Type, OptionalVaccine and PrintSelected parameters and passes
            ' fixed values. Any other mode converts OptionalVaccine and PrintSelected with CBool,
            ' which throws on text that is not a recognisable boolean and ends in the Catch.
            If Request("mode") = "PR" Then
                objDtImmunization = objImmunizationDtl.LoadImmunization(Request("PT_NO"), "", False, False, "PR")
            Else
                objDtImmunization = objImmunizationDtl.LoadImmunization(Request("PT_NO"), Request("Type"), CBool(Request("OptionalVaccine")), CBool(Request("PrintSelected")))

            End If

            ' With no rows, [Details] is replaced by an empty string, so the slip prints without a
            ' table.
            If objDtImmunization.Rows.Count > 0 Then
                sbPatientDetails.AppendLine("<table class='TableData' style='width:100%;border: 1px solid gray;'>")

                sbPatientDetails.AppendLine("<tr style='border-bottom: 1px solid gray;'>")
                sbPatientDetails.AppendLine("<th class='TableHead' align='left' >Age</th>")
                sbPatientDetails.AppendLine("<th class='TableHead' align='left' >Vaccine</th>")
                sbPatientDetails.AppendLine("<th class='TableHead' align='left' >Start Due Date</th>")
                sbPatientDetails.AppendLine("<th class='TableHead' align='left'>End Due Date</th>")
                sbPatientDetails.AppendLine("<th class='TableHead' align='left'>Given On</th>")
                sbPatientDetails.AppendLine("</tr>")

                For Each rowData As DataRow In objDtImmunization.Rows
                    ' Counts every row with this AGE across the whole table, so the rowspan
                    ' matches the group only when rows of one age are adjacent. With three rows of
                    ' one age, the first gets rowspan 3 and the next two hide their age cell.
                    AgeRowSpan = objDtImmunization.Select("AGE='" & rowData("AGE") & "'", "").Length
                    sbPatientDetails.AppendLine("<tr>")
                    ' The first row of each age group shows a visible cell spanning the group.
                    ' Later rows still write the cell, hidden with display:none.
                    If OldAge <> rowData("AGE") Then
                        sbPatientDetails.AppendLine("<td rowspan='" & AgeRowSpan & "' class='TableData'>" & rowData("AGE").ToString() & "</td>")
                    Else
                        sbPatientDetails.AppendLine("<td rowspan='" & AgeRowSpan & "' style='display:none;' class='TableData'>" & rowData("AGE").ToString() & "</td>")
                    End If

                    sbPatientDetails.AppendLine("<td class='TableData' style='white-space:normal; font-weight:bold;'>" & StrConv(CType(rowData("VACCINATION"), String), VbStrConv.Uppercase) & "</td>")
                    sbPatientDetails.AppendLine("<td class='TableData'>" & rowData("Due_date").ToString() & "</td>")
                    sbPatientDetails.AppendLine("<td class='TableData'>" & rowData("End_duedate").ToString() & "</td>")
                    sbPatientDetails.AppendLine("<td class='TableData'>" & rowData("GIVEN_DATE").ToString() & "</td>")
                    sbPatientDetails.AppendLine("</tr>")

                    ' OldAge holds the previous row's age as text, and the next row compares
                    ' against it to decide whether it starts a new group.
                    OldAge = rowData("AGE").ToString()
                Next
                sbPatientDetails.AppendLine("</table>")

            End If

            strImmunization = strImmunization.Replace("[Details]", sbPatientDetails.ToString())

            sbPatientDetails.Clear()

            ' Filling PrintAreaDiv is the last step, so after an exception the div keeps its
            ' previous contents.
            PrintAreaDiv.InnerHtml = strImmunization
        Catch ex As Exception
            ' Logs the method name, message and request URL; the exception is not rethrown, so the
            ' caller carries on as if loading succeeded.
            objGenFun.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex)
        End Try
    End Sub

#End Region

#Region "Assessment Details"

    ''' <summary>
    ''' Builds the assessment summary print view from NurseAssessment.html. It fills the doctor,
    ''' patient, hospital and visit-date placeholders and inserts the HTML that EMR_NursesAssessment
    ''' returns for the visit, then shows the result in PrintAreaDiv. When the template holds the
    ''' marker PDFFORMAT, the same HTML also goes to PDFGenerator for download.
    ''' </summary>
    Private Sub LoadAssessmentSummary()
        Dim objEMR As New CareDeskBLL
        Dim objSettingsdto As New CareDeskSettingsDto
        Dim objSettingsBLL As New CareDeskSettingsBLL
        Dim dtPatient As New DataTable()
        Dim objCriteria As New Criteria
        Dim dtVitals As DataTable
        Dim dtHospitalSettings As DataTable
        Dim strReturn As String = ""
        Dim dtPatientDetails As DataTable
        Dim hsdto As New HospitalSettingsDto
        Dim ObjSettings As New SettingsBLL
        Dim objHospital As New HospitalBLL
        Dim objPatient As New PatientBLL
        Dim strPatientDetails As New System.Text.StringBuilder()
        Dim objVitals As New VitalsBLL
        Dim AssDocode As String
        Dim CalFrom As DateTime
        Dim genfun As New GenFunction
        Dim strFilePath As String
        Dim reader As StreamReader
        Dim IsPdf As String = "N"
        Dim VitalDtls As String = ""
        Dim PatientInfo As String
        Dim dtpatients As New DataTable()
        Dim Settingsdtl As New DataTable
        Dim strImageHtml As String = String.Empty

        Try
            dtpatients = objPatient.GetPatientById(Request("PT_NO"))
            objSettingsdto = objSettingsBLL.GetCareDeskSettings(Session("hocode"))
            ' AssDoCode takes priority and an empty value falls back to docode. Calling ToString
            ' on a parameter missing from the request throws, which ends in the Catch with nothing
            ' rendered.
            AssDocode = Request("AssDoCode").ToString()
            If AssDocode = String.Empty Then
                AssDocode = Request("docode").ToString()
            End If
            hsdto = ObjSettings.GetHospitalSettings()

            spTitle.InnerText = "Assessment Summary"

            strFilePath = Server.MapPath("~") & "\html\"
            Dim di As New System.IO.FileInfo(strFilePath & "NurseAssessment.html")
            reader = di.OpenText()
            strReturn = Server.HtmlDecode(reader.ReadToEnd)
            ' The test needs the marker past position 0, so a template that begins with PDFFORMAT
            ' is not treated as a PDF.
            If strReturn.IndexOf("PDFFORMAT") > 0 Then
                IsPdf = "Y"
            End If
            reader.Close()

            '----------------------------Doctor Related Changes[Start]-----------------------------'
            Dim docDto As New DoctorDto
            Dim docBll As New DoctorBLL
            ' Doctor placeholders follow AssDoCode only, so when AssDocode fell back to docode
            ' above, those placeholders stay unreplaced.
            If Request("AssDoCode") <> Nothing Then
                objCriteria.Add("DoCode", "=", Request("AssDoCode"))
                docDto = docBll.Retrieve(objCriteria)(0)
                strReturn = strReturn.Replace("[DoctorName]", docDto.DocName.ToString)
                strReturn = strReturn.Replace("[DocQualification]", docDto.DocQualification.ToString())
                strReturn = strReturn.Replace("[Speciality]", docDto.Speciality.ToString())

                objCriteria.Clear()
            End If
            PatientDetails(strReturn)
            ' Hospital information uses the Mhcode request value and is filled only when the
            ' patient lookup returned a row.
            If dtpatients.Rows.Count > 0 Then
                genfun.HospitalInformation(strReturn, Request("Mhcode"))
            End If
            '----------------------------Doctor Related Changes[End]-----------------------------'

            '----------------------------Date Related Changes[Start]-----------------------------'
            If Not (Request("VisitDate") Is Nothing) AndAlso Request("VisitDate") <> "" Then
                genfun.ConvertToDate(Request("VisitDate"), CalFrom, "dd/MM/yyyy")
                strReturn = strReturn.Replace("[DoVisit]", CalFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            Else
                strReturn = strReturn.Replace("[DoVisit]", "")
            End If
            '----------------------------Date Related Changes[End]-----------------------------'


            strPatientDetails.Clear()
            Dim sw As New StringWriter()
            Dim htmlTW As New HtmlTextWriter(sw)
            dtPatient.Clear()
            Dim sbNurses As String = ""
            ' The assessment body comes back as a ready HTML string built from the request's
            ' patient, doctor, visit and module values. It is inserted unchanged at [Details].
            sbNurses = objEMR.EMR_NursesAssessment(Request("pt_no"), AssDocode, Request("opn_key"), Request("Mhcode"), Request("CModule"), Request("VisitNo"), Request("VisitDate"), Request("EntryFrom"), Request("FromPrint"))
            strReturn = strReturn.Replace("[Details]", sbNurses)
            strPatientDetails.Clear()
            ' The div is filled before any PDF work, so the preview still shows if PDF generation
            ' fails afterwards.
            PrintAreaDiv.InnerHtml = strReturn


            If IsPdf = "Y" Then
                Dim objPdf As New PDFGenerator
                objPdf.SourceHtmlString = strReturn
                ' The file name carries the patient number, so patient 1234 gives
                ' NurseAssessmentsummary_1234.pdf.
                Dim strPdfFile As String = "NurseAssessmentsummary_" & Request("pt_no") & ".pdf"
                objPdf.GenerateAndDownloadPdf(strPdfFile, False)
                Dim strPdfError As String
                strPdfError = objPdf.ErrorString
                ' A non-blank ErrorString means generation failed. It is logged here, and the
                ' thrown exception is logged a second time by the Catch below.
                If Trim(strPdfError).Length > 0 Then
                    genfun.AddToLogFile("LoadAssessmentSummary:" & strPdfError)
                    Throw New Exception(strPdfError)
                End If
            End If
        Catch ex As Exception
            genfun.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex)
        End Try
    End Sub


#End Region

End Class
