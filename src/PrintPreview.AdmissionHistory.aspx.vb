Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

#Region "Settings"

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fills the AdmissionHistory.htm template with hospital, patient, doctor and admission-history
    ''' values, shows it in PrintAreaDiv, and sends it as a PDF download when the template carries
    ''' the PDFFORMAT marker. Placeholders are swapped by plain String.Replace, so every occurrence
    ''' of a bracketed token gets the same value. Any exception is logged and swallowed, so the page
    ''' keeps whatever the preview held at that point.
    ''' </summary>
    Private Sub LoadAdmissionHistory()

        Dim objOpConsultBLL As New OpConsultBLL
        Dim RTFDataTable As New DataTable
        Dim strTemplate As String = ""
        Dim textReader As System.IO.StreamReader
        Dim HtmlTable As String
        Dim strCodeClass As String = ""
        Dim OperItem As String = ""
        Dim FinalDiag As String = ""
        Dim BycatCode As String = ""
        HtmlTable = String.Empty
        Dim stringout = New System.Text.StringBuilder
        Dim objGenFunc As New GenFunction
        stringout.Append("")
        Dim PDFFORMAT As String = "N"

        Dim tempdt As New DataTable
        Try

            ' The template is read from the html folder under the site root. If the file is
            ' missing, OpenText throws and the Catch ends the method before anything is shown.
            Dim strFilePath As String = Server.MapPath("~") & "\html\"
            Dim sfile As New IO.FileInfo(strFilePath & "AdmissionHistory.htm")
            textReader = sfile.OpenText()
            ' HtmlDecode turns entities in the template into literal characters before any value
            ' is inserted. The values inserted below are encoded afterwards, so they are not
            ' decoded again.
            strTemplate = Server.HtmlDecode(textReader.ReadToEnd())
            textReader.Close()


            ' Hospital and patient placeholders are left to HospitalInformation and
            ' PatientDetails, which run before the marker check and before the doctor and history
            ' values go in.
            objGenFunc.HospitalInformation(strTemplate, "")

            PatientDetails(strTemplate)
            ' The PDF step is switched on by the text PDFFORMAT in the template. IndexOf returns
            ' -1 when the text is absent and 0 only for a match at the very first character, so
            ' only a marker after the first character counts.
            Dim pos As Integer = strTemplate.IndexOf("PDFFORMAT")

            If pos > 0 Then
                PDFFORMAT = "Y"
            End If


            Dim objDoctorvalue As New DoctorDto
            Dim objDoctorBLL As New DoctorBLL
            Dim objIPConsultBLL As New IPConsultBLL
            Dim objCriteria As New Criteria
            Dim objSettingsBLL As New SettingsBLL
            Dim objDrSettings As New DoctorSettingsDto
            ' Both the doctor settings and the doctor row are looked up by the DoCode query-string
            ' value.
            objDrSettings = objSettingsBLL.GetDoctorSettings(Request.Item("DoCode"))


            objCriteria.Add("DoCode", "=", Request.Item("DoCode"), "")
            ' Only the first doctor the criteria return is used for the name, qualification and
            ' speciality.
            objDoctorvalue = (objDoctorBLL.Retrieve(objCriteria))(0)
            strTemplate = strTemplate.Replace("[DoctorName]", Server.HtmlEncode(objDoctorvalue.DocName.ToString()))
            strTemplate = strTemplate.Replace("[DocQualification]", Server.HtmlEncode(objDoctorvalue.DocQualification.ToString()))
            strTemplate = strTemplate.Replace("[Speciality]", Server.HtmlEncode(objDoctorvalue.Speciality.ToString()))
            ' The visit-date caption is fixed text, not a value.
            strTemplate = strTemplate.Replace("[capVisitDate]", "Date")
            'consulttype
            If objDrSettings.DrConsultType <> "" Then
                strTemplate = strTemplate.Replace("[ConsultType]", Server.HtmlEncode(objDrSettings.DrConsultType))
            Else
                strTemplate = strTemplate.Replace("[ConsultType]", "")
            End If
            If objDrSettings.DirectOPDNumber <> "" Then
                strTemplate = strTemplate.Replace("[OPDNumber]", Server.HtmlEncode(objDrSettings.DirectOPDNumber))
            Else
                strTemplate = strTemplate.Replace("[OPDNumber]", "")
            End If

            Dim sw = New System.IO.StringWriter()
            Dim htmlTW = New System.Web.UI.HtmlTextWriter(sw)
            RTFDataTable.Clear()

            ' The history is fetched with pt_no, VisitNo and OPIP from the query string, and only
            ' the first row is read. When the table is Nothing or empty, every history placeholder
            ' below (for example [Complaints]) stays in the output as literal text.
            RTFDataTable = objOpConsultBLL.GetAdmissionHistory(Request.Item("pt_no"), Request.Item("VisitNo"), Request.Item("OPIP"))

            If Not RTFDataTable Is Nothing Then
                If RTFDataTable.Rows.Count > 0 Then
                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHC_COMPLAINTS")) Then
                        ' Free text is HTML-encoded first, then each line break becomes <br />, so
                        ' the inserted tags are not escaped. CRLF is replaced before lone CR and
                        ' LF so that a Windows break yields one <br />, not two: "cough\r\nfever"
                        ' prints as "cough<br />fever".
                        strTemplate = strTemplate.Replace("[Complaints]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHC_COMPLAINTS").ToString()).Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />"))
                    Else
                        strTemplate = strTemplate.Replace("[Complaints]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHC_HISTORY")) Then
                        strTemplate = strTemplate.Replace("[History]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHC_HISTORY").ToString()) _
                        .Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />"))
                    Else
                        strTemplate = strTemplate.Replace("[History]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHN_RESPIRATION")) Then
                        ' Vital values are encoded as they stand, with no line-break handling. A
                        ' null value clears the placeholder.
                        strTemplate = strTemplate.Replace("[Resp]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHN_RESPIRATION")))
                    Else
                        strTemplate = strTemplate.Replace("[Resp]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHN_PULSE")) Then
                        strTemplate = strTemplate.Replace("[Pulse]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHN_PULSE")))
                    Else
                        strTemplate = strTemplate.Replace("[Pulse]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHN_SBP")) Then
                        strTemplate = strTemplate.Replace("[SBP]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHN_SBP")))
                    Else
                        strTemplate = strTemplate.Replace("[SBP]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHN_DBP")) Then
                        strTemplate = strTemplate.Replace("[DBP]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHN_DBP")))
                    Else
                        strTemplate = strTemplate.Replace("[DBP]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHN_TEMPRATURE")) Then
                        strTemplate = strTemplate.Replace("[Temp]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHN_TEMPRATURE")))
                    Else
                        strTemplate = strTemplate.Replace("[Temp]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHN_WEIGHT")) Then
                        strTemplate = strTemplate.Replace("[Weight]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHN_WEIGHT")))
                    Else
                        strTemplate = strTemplate.Replace("[Weight]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHC_EDDATE")) Then
                        ' The entry time prints as day/month/four-digit year, with a 12-hour
                        ' clock, seconds and AM/PM.
                        strTemplate = strTemplate.Replace("[Date]", objGenFunc.GetDateString(CType(RTFDataTable.Rows(0).Item("AHC_EDDATE"), Date), "dd/MM/yyyy hh:mm:ss tt"))
                    Else
                        strTemplate = strTemplate.Replace("[Date]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHD_VSDDATE")) Then
                        ' The visit date prints as the date only, without a time.
                        strTemplate = strTemplate.Replace("[DoVisit]", objGenFunc.GetDateString(CType(RTFDataTable.Rows(0).Item("AHD_VSDDATE"), Date), "dd/MM/yyyy"))
                    Else
                        strTemplate = strTemplate.Replace("[DoVisit]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHC_EXAM")) Then
                        ' The examination, diagnosis and plan get the same treatment as
                        ' complaints: encode first, then turn line breaks into <br />.
                        strTemplate = strTemplate.Replace("[Exam]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHC_EXAM").ToString()) _
                        .Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />"))
                    Else
                        strTemplate = strTemplate.Replace("[Exam]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHC_DIAGNOSIS")) Then
                        strTemplate = strTemplate.Replace("[Diagnosis]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHC_DIAGNOSIS").ToString()) _
                        .Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />"))
                    Else
                        strTemplate = strTemplate.Replace("[Diagnosis]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHC_PLAN")) Then
                        strTemplate = strTemplate.Replace("[Plan]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHC_PLAN").ToString()) _
                         .Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />"))
                    Else
                        strTemplate = strTemplate.Replace("[Plan]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHC_ISOLATION")) Then
                        ' Isolation, vital-sign, diet and activity notes are encoded as single
                        ' values; any line breaks in them are kept as they are.
                        strTemplate = strTemplate.Replace("[Isolation]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHC_ISOLATION")))
                    Else
                        strTemplate = strTemplate.Replace("[Isolation]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHC_VITALSIGN")) Then
                        strTemplate = strTemplate.Replace("[Vital]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHC_VITALSIGN")))
                    Else
                        strTemplate = strTemplate.Replace("[Vital]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHC_DIET")) Then
                        strTemplate = strTemplate.Replace("[Diet]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHC_DIET")))
                    Else
                        strTemplate = strTemplate.Replace("[Diet]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHC_ACTIVITY")) Then
                        strTemplate = strTemplate.Replace("[Activity]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHC_ACTIVITY")))
                    Else
                        strTemplate = strTemplate.Replace("[Activity]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("AHN_COST")) Then
                        strTemplate = strTemplate.Replace("[Cost]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("AHN_COST")))
                    Else
                        strTemplate = strTemplate.Replace("[Cost]", "")
                    End If

                    If Not IsDBNull(RTFDataTable.Rows(0).Item("PreParedDoc")) Then
                        ' PreParedDoc fills [Prepared], and BDC_NO below fills [Bed].
                        strTemplate = strTemplate.Replace("[Prepared]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("PreParedDoc")))
                    Else
                        strTemplate = strTemplate.Replace("[Prepared]", "")
                    End If


                    If Not IsDBNull(RTFDataTable.Rows(0).Item("BDC_NO")) Then
                        strTemplate = strTemplate.Replace("[Bed]", Server.HtmlEncode(RTFDataTable.Rows(0).Item("BDC_NO")))
                    Else
                        strTemplate = strTemplate.Replace("[Bed]", "")
                    End If
                End If
            End If

            stringout.Clear()
            ' The preview is set before the PDF is made, so the page shows the filled template
            ' even when PDF generation fails.
            PrintAreaDiv.InnerHtml = strTemplate


            If PDFFORMAT = "Y" Then
                Dim pdf As New Cylaza.Sysatro.PdfGenerator.PDFGenerator
                pdf.SourceHtmlString = strTemplate
                ' The download name is a fixed prefix joined with the patient number from the
                ' query string.
                Dim strPdfFileName As String = "MRIRequest_" + Request.Item("pt_no") + ".pdf"
                pdf.GenerateAndDownloadPdf(strPdfFileName, False, False)
                Dim strError As String = pdf.ErrorString
                ' A non-blank ErrorString from the generator is logged and then thrown. The Catch
                ' below therefore logs the same failure a second time, with the method name and
                ' request URL.
                If Trim(strError).Length > 0 Then
                    objGenFunc.AddToLogFile("LoadMRIRequestForm:" + strError, Nothing, "", "")
                    Throw New Exception(strError)
                End If
            End If


        Catch expErr As Exception
            ' Every exception ends here. It is logged with the method name, the message and the
            ' raw URL and is not rethrown, so the request completes normally.
            objGenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & expErr.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, expErr, "", "")
        End Try

    End Sub


End Class

#End Region
