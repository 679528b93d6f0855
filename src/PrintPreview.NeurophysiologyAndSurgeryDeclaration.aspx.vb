Imports System
Imports System.Web.UI
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Text
Imports System.Web.UI.WebControls
Imports System.Linq
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports Cylaza.Sysatro.PdfGenerator
Imports System.Web.Script.Services
Imports System.Web.Services

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "ElectroNeurophysiology"
    ''' <summary>
    ''' Fills the electro-neurophysiology request template with doctor details, ward and bed, and
    ''' request details. Each test flag prints as a tick mark or blank space. The result goes to
    ''' PrintAreaDiv and, when the template carries the PDF marker, to a PDF as well.
    ''' </summary>
    Private Sub LoadElectroNeurophysiology()
        Dim dt_InvData As New DataTable
        Dim bll_Inv As New InvestigationBLL
        Dim sfilename As String = "", content As String = ""
        Dim myfile1 As StreamReader
        Dim myFileinfo As FileInfo
        Dim path As String
        Dim NoRec As Integer
        Dim sName, sAge, sGender As String
        sName = "" : sAge = "" : sGender = "" : Dim Sno As String = ""
        Dim sbhead As New StringBuilder
        Dim objGen As New GenFunction
        sbhead.Append("")
        NoRec = 0
        Dim Pformat As String = "N"
        Dim dt_medCode As New DataTable
        Dim visno As String = ""
        Try
            path = Server.MapPath("~") & "\html\"
            myFileinfo = New FileInfo(path + "ElectroNeurophysiology.htm")
            myfile1 = myFileinfo.OpenText()
            sfilename = Server.HtmlDecode(myfile1.ReadToEnd())
            myfile1.Close()
            objGen.HospitalInformation(sfilename, "")
            PatientDetails(sfilename)

            ' Only a PDFFORMAT marker found after the first character of the template switches on
            ' PDF output.
            If sfilename.IndexOf("PDFFORMAT") > 0 Then
                Pformat = "Y"
            End If

            Dim docDto As New DoctorDto
            Dim bll As New DoctorBLL
            Dim bllipconsult As New IPConsultBLL
            Dim docCriteria = New Criteria()
            Dim settingsBll As New SettingsBLL
            Dim dto As New DoctorSettingsDto
            dto = settingsBll.GetDoctorSettings(Request("DoCode"))

            docCriteria.Add("DoCode", "=", Request("DoCode"), "")
            ' Only the first doctor matching DoCode is used. An empty result throws, and the catch
            ' below logs it.
            docDto = bll.Retrieve(docCriteria)(0)
            sfilename = sfilename.Replace("[DoctorName]", docDto.DocName.ToString())
            sfilename = sfilename.Replace("[DocQualification]", docDto.DocQualification.ToString())
            sfilename = sfilename.Replace("[Speciality]", docDto.Speciality.ToString())
            sfilename = sfilename.Replace("[capVisitDate]", "Date")
            ' The requesting doctor code is encoded because it comes straight from the query
            ' string.
            sfilename = sfilename.Replace("[ReqDocode]", Server.HtmlEncode(Request("DoCode")))

            If dto.DrConsultType <> "" Then
                sfilename = sfilename.Replace("[ConsultType]", dto.DrConsultType)
            Else
                sfilename = sfilename.Replace("[ConsultType]", "")
            End If
            If dto.DirectOPDNumber <> "" Then
                sfilename = sfilename.Replace("[OPDNumber]", dto.DirectOPDNumber)
            Else
                sfilename = sfilename.Replace("[OPDNumber]", "")
            End If
            Dim sWriter As StringWriter = New StringWriter()
            Dim htmlWriter As HtmlTextWriter = New HtmlTextWriter(sWriter)
            dt_InvData.Clear()
            ' For inpatients, the IP number doubles as the visit key for the request lookup. Ward
            ' and bed come from the patient's admission rows filtered to that IP number.
            If Request("IPNo") <> "" Then
                visno = Request("IPNo")
                Dim PatientWardBedDataTable As New DataTable
                Dim bllIPAdmission As New IPAdmissionBLL
                PatientWardBedDataTable = bllIPAdmission.Getdata(Request("PT_NO"), "")
                ' Single quotes are doubled so that an IP number containing one stays a valid
                ' DataTable filter literal.
                If PatientWardBedDataTable.Select("IP_NO='" & Request("IPNo").Replace("'", "''") & "'").Length > 0 Then
                    ' CopyToDataTable turns the matching rows into a table whose first row
                    ' supplies the ward description and bed number, with nulls printed as empty
                    ' text.
                    PatientWardBedDataTable = PatientWardBedDataTable.Select("IP_NO='" & Request("IPNo").Replace("'", "''") & "'").CopyToDataTable()
                    sfilename = sfilename.Replace("[IPNO]", Server.HtmlEncode(Request("IPNo")))
                    sfilename = sfilename.Replace("[Ward]", IIf(IsDBNull(PatientWardBedDataTable.Rows(0)("nsc_desc")) = True, "", PatientWardBedDataTable.Rows(0)("nsc_desc")))
                    sfilename = sfilename.Replace("[Bed]", IIf(IsDBNull(PatientWardBedDataTable.Rows(0)("BDC_NO")) = True, "", PatientWardBedDataTable.Rows(0)("BDC_NO")))
                Else
                    sfilename = sfilename.Replace("[Ward]", "")
                    sfilename = sfilename.Replace("[Bed]", "")
                End If
            Else
                ' Outpatients use VisitNo as the lookup key and blank out the inpatient fields.
                visno = Request("VisitNo")
                sfilename = sfilename.Replace("[IPNO]", "")
                sfilename = sfilename.Replace("[Ward]", "")
                sfilename = sfilename.Replace("[Bed]", "")
            End If
            ' Only the first returned row fills the form. With no rows, the request placeholders
            ' are left in the text.
            dt_InvData = bll_Inv.LoadElectroNeurophysiology(Request("PT_NO"), visno, Request("DOCODE"), Request("encode"))
            If Not dt_InvData Is Nothing Then
                If dt_InvData.Rows.Count > 0 Then
                    ' Medication and diagnosis are encoded before line breaks become <br /> tags,
                    ' so typed markup prints literally.
                    sfilename = sfilename.Replace("[Medication]", Server.HtmlEncode(dt_InvData.Rows(0)("medication").ToString()).Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />") & "")
                    sfilename = sfilename.Replace("[Diagnosis]", Server.HtmlEncode(dt_InvData.Rows(0)("diagnosis").ToString()).Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />") & "")
                    sfilename = sfilename.Replace("[Consultant]", Server.HtmlEncode(dt_InvData.Rows(0)("doc_name") & ""))
                    ' Appending "" turns a DBNull flag into an empty string, so only an exact "Y"
                    ' prints the check-mark entity. Anything else prints three non-breaking
                    ' spaces, keeping the cell roughly the same width.
                    sfilename = sfilename.Replace("[nerve1]", IIf((dt_InvData.Rows(0)("NERVE1") & "") = "Y", "&#10004;", "&nbsp;&nbsp;&nbsp;"))
                    sfilename = sfilename.Replace("[nerve2]", IIf((dt_InvData.Rows(0)("NERVE2") & "") = "Y", "&#10004;", "&nbsp;&nbsp;&nbsp;"))
                    sfilename = sfilename.Replace("[nerve3]", IIf((dt_InvData.Rows(0)("NERVE3") & "") = "Y", "&#10004;", "&nbsp;&nbsp;&nbsp;"))
                    sfilename = sfilename.Replace("[nerve4]", IIf((dt_InvData.Rows(0)("NERVE4") & "") = "Y", "&#10004;", "&nbsp;&nbsp;&nbsp;"))
                    sfilename = sfilename.Replace("[nerve5]", IIf((dt_InvData.Rows(0)("NERVE5") & "") = "Y", "&#10004;", "&nbsp;&nbsp;&nbsp;"))
                    sfilename = sfilename.Replace("[nerve6]", IIf((dt_InvData.Rows(0)("NERVE6") & "") = "Y", "&#10004;", "&nbsp;&nbsp;&nbsp;"))
                    sfilename = sfilename.Replace("[nerve7]", IIf((dt_InvData.Rows(0)("NERVE7") & "") = "Y", "&#10004;", "&nbsp;&nbsp;&nbsp;"))
                    sfilename = sfilename.Replace("[poten1]", IIf((dt_InvData.Rows(0)("poten1") & "") = "Y", "&#10004;", "&nbsp;&nbsp;&nbsp;"))
                    sfilename = sfilename.Replace("[poten2]", IIf((dt_InvData.Rows(0)("poten2") & "") = "Y", "&#10004;", "&nbsp;&nbsp;&nbsp;"))
                    sfilename = sfilename.Replace("[poten3]", IIf((dt_InvData.Rows(0)("poten3") & "") = "Y", "&#10004;", "&nbsp;&nbsp;&nbsp;"))
                    sfilename = sfilename.Replace("[emg]", IIf((dt_InvData.Rows(0)("emg") & "") = "Y", "&#10004;", "&nbsp;&nbsp;&nbsp;"))
                    sfilename = sfilename.Replace("[eeg]", IIf((dt_InvData.Rows(0)("eeg") & "") = "Y", "&#10004;", "&nbsp;&nbsp;&nbsp;"))
                    ' "O" prints OP; any other value, including a null, prints IP.
                    sfilename = sfilename.Replace("[OPIP]", IIf((dt_InvData.Rows(0)("PAT_TYPE") & "") = "O", "OP", "IP"))
                End If
            End If
            sbhead.Clear()
            PrintAreaDiv.InnerHtml = sfilename
            If Pformat = "Y" Then
                Dim generator As PDFGenerator

                generator = New PDFGenerator()

                generator.SourceHtmlString = sfilename

                'Generates and downloads PDF with a given name
                Dim FileName As String = "ConsultationRequest_" & Request("pt_no") & ".pdf"
                ' The file name is built from the pt_no query value.
                generator.GenerateAndDownloadPdf(FileName, False, False)

                'Gets the error string if any.
                Dim errorString As String = generator.ErrorString

                'check the error string
                If Trim(errorString).Length > 0 Then
                    ' A non-empty error is logged here, then thrown into the catch below, where it
                    ' is logged a second time with the request URL.
                    objGen.AddToLogFile("LoadReferenceRequest:" & errorString, Nothing, "", "")
                    Throw New Exception(errorString)
                End If
            End If
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
#End Region
#Region "Surgery Declaration"
    ''' <summary>
    ''' Fills the surgery declaration template with doctor details, ward and bed, surgery details,
    ''' the admission cost and a comma-joined list of planned surgeries. It then shows the page and,
    ''' when the template carries the PDF marker, exports it as a PDF.
    ''' </summary>
    Private Sub SurgeryDeclarationForm()
        Dim SurgeryRequestBllObj As New SurgeryRequestBLL
        Dim OpConsultBllObj As New OpConsultBLL
        Dim content As String = "", TreatmentDetails As String = ""
        Dim myfile1 As StreamReader
        Dim myFileinfo As FileInfo
        Dim path As String
        Dim DtSurgery As New DataTable
        Dim NoRec As Integer
        Dim sName, sAge, sGender As String
        sName = "" : sAge = "" : sGender = "" : Dim Sno As String = ""
        Dim sbhead As New StringBuilder
        Dim objGen As New GenFunction
        sbhead.Append("")
        NoRec = 0
        Dim Pformat As String = "N"
        Dim DTtrtItems, DtTrtAdd As New DataTable
        Dim HospitalDto As HospitalSettingsDto
        HospitalDto = New HospitalSettingsDto()
        Dim SurgeryDate, visitno As String
        SurgeryDate = "" : visitno = ""
        Try
            path = Server.MapPath("~") & "\html\"
            myFileinfo = New FileInfo(path + "SurgeryDeclarationForm.htm")
            myfile1 = myFileinfo.OpenText()
            content = Server.HtmlDecode(myfile1.ReadToEnd())
            myfile1.Close()
            objGen.HospitalInformation(content, "")
            PatientDetails(content)
            If content.IndexOf("PDFFORMAT") > 0 Then
                Pformat = "Y"
            End If


            'doctor info as per table settings
            Dim docDto As New DoctorDto
            Dim bll As New DoctorBLL
            Dim bllipconsult As New IPConsultBLL
            Dim docCriteria = New Criteria()
            Dim settingsBll As New SettingsBLL
            Dim dto As New DoctorSettingsDto

            HospitalDto = settingsBll.GetHospitalSettings()

            dto = settingsBll.GetDoctorSettings(Request("DoCode"))

            docCriteria.Add("DoCode", "=", Request("DoCode"), "")
            ' Only the first doctor matching DoCode is used. No match throws, and the catch at the
            ' end logs it.
            docDto = bll.Retrieve(docCriteria)(0)
            content = content.Replace("[DoctorName]", docDto.DocName.ToString())
            content = content.Replace("[DocQualification]", docDto.DocQualification.ToString())
            content = content.Replace("[Speciality]", docDto.Speciality.ToString())
            content = content.Replace("[capVisitDate]", "Date")

            If dto.DrConsultType <> "" Then
                content = content.Replace("[ConsultType]", dto.DrConsultType)
            Else
                content = content.Replace("[ConsultType]", "")
            End If
            If dto.DirectOPDNumber <> "" Then
                content = content.Replace("[OPDNumber]", dto.DirectOPDNumber)
            Else
                content = content.Replace("[OPDNumber]", "")
            End If
            ' Inpatient ward and bed come from the admission rows matching IPNo, with quotes
            ' doubled for the filter expression. Outpatients get blank inpatient fields.
            If Request("IPNo") <> "" Then
                visitno = Request("IPNo")
                Dim PatientWardBedDataTable As New DataTable
                Dim bllIPAdmission As New IPAdmissionBLL
                PatientWardBedDataTable = bllIPAdmission.Getdata(Request("PT_NO"), "")
                If PatientWardBedDataTable.Select("IP_NO='" & Request("IPNo").Replace("'", "''") & "'").Length > 0 Then
                    PatientWardBedDataTable = PatientWardBedDataTable.Select("IP_NO='" & Request("IPNo").Replace("'", "''") & "'").CopyToDataTable()
                    content = content.Replace("[IPNO]", Server.HtmlEncode(Request("IPNo")))
                    content = content.Replace("[Ward]", IIf(IsDBNull(PatientWardBedDataTable.Rows(0)("nsc_desc")) = True, "", PatientWardBedDataTable.Rows(0)("nsc_desc")))
                    content = content.Replace("[Bed]", IIf(IsDBNull(PatientWardBedDataTable.Rows(0)("BDC_NO")) = True, "", PatientWardBedDataTable.Rows(0)("BDC_NO")))
                Else
                    content = content.Replace("[Ward]", "")
                    content = content.Replace("[Bed]", "")
                End If

            Else
                visitno = Request("visitno")
                content = content.Replace("[IPNO]", "")
                content = content.Replace("[Ward]", "")
                content = content.Replace("[Bed]", "")
            End If

            Dim ActDate As Date
            ' The date query value is passed with a dd/MM/yyyy pattern. ActDate, together with the
            ' patient, doctor and TbSlno values, keys both surgery queries below.
            objGen.ConvertToDate(Request("date"), ActDate, "dd/MM/yyyy")

            DtSurgery = SurgeryRequestBllObj.GetSurgeryDeclarationDetails(Request("PT_NO"), ActDate, Request("docode"), Request("TbSlno"))
            ' Only the first declaration row is used. With none, the department, diagnosis, cost
            ' and other header placeholders stay in the text.
            If DtSurgery.Rows.Count > 0 Then
                content = content.Replace("[Department]", DtSurgery.Rows(0)("DPC_DESC") & "")
                ' Diagnosis and complications are encoded, while the other description columns are
                ' inserted as stored. Appending "" turns nulls into empty text.
                content = content.Replace("[Diagnosis]", Server.HtmlEncode(DtSurgery.Rows(0)("DIAGNOSIS") & ""))
                content = content.Replace("[Doctor]", DtSurgery.Rows(0)("DOC_NAME") & "")
                content = content.Replace("[Mstatus]", DtSurgery.Rows(0)("MSC_DESC") & "")
                content = content.Replace("[Complications]", Server.HtmlEncode(DtSurgery.Rows(0)("MAJOR_COMPLICTN") & ""))

                ' A null booking date leaves SurgeryDate empty, so [SurgeryDate] is cleared.
                If (Not IsDBNull(DtSurgery.Rows(0)("BKD_DATE"))) Then
                    SurgeryDate = objGen.GetDateString(DtSurgery.Rows(0)("BKD_DATE"), "dd/MM/yyyy")
                End If
                content = content.Replace("[SurgeryDate]", SurgeryDate)

                Dim DtCost As New DataTable
                Dim pattype As String = ""
                ' "O" selects the OP history and anything else selects IP. The cost then comes
                ' from the first admission history row for the surgery row's IP_NO.
                If (DtSurgery.Rows(0)("PAT_TYPE") & "") = "O" Then
                    pattype = "OP"
                Else
                    pattype = "IP"

                End If
                DtCost = OpConsultBllObj.GetAdmissionHistory(Request("Pt_No"), DtSurgery.Rows(0)("IP_NO").ToString(), pattype)
                If DtCost.Rows.Count > 0 Then
                    content = content.Replace("[Cost]", DtCost.Rows(0)("AHN_COST") & "")
                Else
                    content = content.Replace("[Cost]", "")
                End If
            End If
            Dim DtSurDesc As New DataTable
            Dim Surgery As String = ""
            ' Each SRC_DESC row is joined with commas and no spaces: rows "A", "B", "C" give
            ' "A,B,C". No rows give an empty string, which still clears [Surgery].
            DtSurDesc = SurgeryRequestBllObj.GetSurgeryDescription(Request("PT_NO"), ActDate, Request("docode"), Request("TbSlno"))
            If DtSurDesc.Rows.Count > 0 Then
                For Each dr As DataRow In DtSurDesc.Rows
                    If Surgery <> "" Then
                        Surgery = Surgery + ","
                    End If
                    Surgery = Surgery & dr("SRC_DESC")
                Next
            End If
            content = content.Replace("[Surgery]", Surgery)
            PrintAreaDiv.InnerHtml = content

            If Pformat = "Y" Then
                Dim generator As PDFGenerator

                generator = New PDFGenerator()

                generator.SourceHtmlString = content

                'Generates and downloads PDF with a given name
                Dim FileName As String = "SurgeryDeclarationForm" & Request("pt_no") & ".pdf"
                ' The name is SurgeryDeclarationForm followed directly by the pt_no value, with no
                ' separator.
                generator.GenerateAndDownloadPdf(FileName, False, False)

                'Gets the error string if any.
                Dim errorString As String = generator.ErrorString

                'check the error string
                If Trim(errorString).Length > 0 Then
                    ' A non-empty error is logged, then thrown and logged again by the catch
                    ' below.
                    objGen.AddToLogFile("SurgeryDeclarationForm:" & errorString, Nothing, "", "")
                    Throw New Exception(errorString)
                End If
            End If

        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Tests whether a byte array decodes as an image by loading it with System.Drawing and
    ''' discarding it at once. The Using blocks dispose both the stream and the image.
    ''' </summary>
    Public Shared Function IsValidImage(ByVal bytes As Byte()) As Boolean
        Dim objGenFun As New GenFunction
        ' Only ArgumentException is caught, which includes ArgumentNullException. Nothing
        ' (rejected by MemoryStream) and data Image.FromStream can't read, such as an empty array,
        ' both return False. Other exception types propagate to the caller.
        Try
            Using ms = New MemoryStream(bytes)
                Using img = System.Drawing.Image.FromStream(ms)
                End Using
            End Using
        Catch ex As ArgumentException
            ' The failure is logged with the method name and exception source before reporting the
            ' bytes as invalid.
            objGenFun.AddToLogFile("Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return False
        End Try
        ' Reaching here means the bytes decoded without an ArgumentException.
        Return True
    End Function

End Class
