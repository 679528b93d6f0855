Imports System.IO
Imports System.Text
Imports System.Configuration
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Web.UI
Imports System.Globalization

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "SurgeryRequestReport"
    ''' <summary>
    ''' Fills the surgery request report. It loads an HTML template and replaces its bracketed
    ''' placeholders with patient, doctor, diagnosis, allergy and surgery data, read with the query
    ''' string keys PT_NO, DoCode, SrSlno and srCode. The finished markup goes into PrintAreaDiv. If
    ''' any step throws, the exception is logged and PrintAreaDiv is not assigned, although the
    ''' title text has already been set by then.
    ''' </summary>
    Private Sub SurgeryRequestPrint()
        Try
            spTitle.InnerText = "SURGERY REQUEST REPORT"

            Dim Html As String = ""
            Dim objinsBll As New InsuranceBLL
            Dim objpaBll As New PatientBLL
            Dim dtPat As New DataTable
            Dim dt As DataTable
            Dim objhosBll As New HospitalBLL
            Dim PageNo As String = ""
            Dim fi As IO.FileInfo
            Dim readerSurReportTemplate As IO.StreamReader
            Dim sptnoRQ As String = Request.QueryString("pt_no")
            ' The template path is the application root plus the html folder. The whole file is
            ' HtmlDecoded before any replacement, so entity-encoded markup in the template becomes
            ' literal markup, and the placeholders are matched against the decoded text.
            Dim path As String = Server.MapPath("~") & "\html\"
            fi = New FileInfo(path & "SurgeryRequestReport.html")
            readerSurReportTemplate = fi.OpenText()
            Html = Server.HtmlDecode(readerSurReportTemplate.ReadToEnd())
            readerSurReportTemplate.Close()
            ' Only the first row of this patient lookup is used. When it returns no rows, the
            ' whole patient block below is skipped, including the hospital information step, and
            ' those placeholders stay in the output as written.
            dtPat = objpaBll.GetPatientById(Request.QueryString("PT_NO"))

            Dim objDocBll = New DoctorBLL
            Dim dtDoc As DataTable = New DataTable
            ' The doctor is looked up only when DoCode is non-empty, with single quotes doubled
            ' inside the filter literal. Otherwise dtDoc stays an empty table and the doctor
            ' placeholders are blanked further down.
            If Request.QueryString("DoCode").Length > 0 Then
                dtDoc = objDocBll.GetDatatable("A.DO_CODE = '" & Request.QueryString("DoCode").Replace("'", "''") & "'")
            End If

            Dim objGen As New GenFunction
            If dtPat.Rows.Count > 0 Then

                objGen.HospitalInformation(Html)
                Html = Html.Replace("[PatientID]", dtPat.Rows(0).Item("PT_NO"))
                Html = Html.Replace("[PatientName]", StrConv(dtPat.Rows(0).Item("PTC_PTNAME"), vbProperCase))

                ' The two address lines are joined with a comma only when both are non-null.
                ' Otherwise both are concatenated through ToString, which gives an empty string
                ' for DBNull. For example, "12 Main St" with a null second line gives "12 Main St"
                ' and no trailing comma.
                If Not IsDBNull(dtPat.Rows(0).Item("PTC_LOADD1")) And Not IsDBNull(dtPat.Rows(0).Item("PTC_LOADD2")) Then
                    Html = Html.Replace("[Address1]", dtPat.Rows(0).Item("PTC_LOADD1").ToString() & "," & dtPat.Rows(0).Item("PTC_LOADD2").ToString())
                Else
                    Html = Html.Replace("[Address1]", dtPat.Rows(0).Item("PTC_LOADD1").ToString() & dtPat.Rows(0).Item("PTC_LOADD2").ToString())
                End If

                If Not IsDBNull(dtPat.Rows(0).Item("PTC_LOADD3")) And Not IsDBNull(dtPat.Rows(0).Item("PTC_LOADD4")) Then
                    Html = Html.Replace("[Address2]", dtPat.Rows(0).Item("PTC_LOADD3").ToString() & "," & dtPat.Rows(0).Item("PTC_LOADD4").ToString())
                Else
                    Html = Html.Replace("[Address2]", dtPat.Rows(0).Item("PTC_LOADD3").ToString() & dtPat.Rows(0).Item("PTC_LOADD4").ToString())
                End If

                Html = Html.Replace("[Sex]", GetGender(dtPat.Rows(0).Item("PTC_SEX")))
                If Not IsDBNull(dtPat.Rows(0).Item("PtAge")) Then
                    Html = Html.Replace("[Age]", dtPat.Rows(0).Item("PtAge"))
                Else
                    Html = Html.Replace("[Age]", "")
                End If
                ' Dates use the invariant culture with day first. For example, 5 March 1980
                ' becomes "05/03/1980", and a null DOB becomes blank.
                If IsDBNull(dtPat.Rows(0).Item("PTD_DOB")) Then
                    Html = Html.Replace("[DOB]", "")
                Else
                    Html = Html.Replace("[DOB]", CDate(dtPat.Rows(0).Item("PTD_DOB")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                End If
                Html = Html.Replace("[Home]", dtPat.Rows(0).Item("PTC_LOPHONE").ToString())
                Html = Html.Replace("[Work]", dtPat.Rows(0).Item("PT_NO"))
                Html = Html.Replace("[Email]", dtPat.Rows(0).Item("PTC_EMAIL").ToString())
                Html = Html.Replace("[Mobile]", dtPat.Rows(0).Item("PTC_MOBILE").ToString())
                ' The first matching doctor row fills the three doctor placeholders. With no row,
                ' all three are replaced by empty strings so no bracket text is printed.
                If dtDoc.Rows.Count > 0 Then
                    Html = Html.Replace("[DoctorName]", dtDoc.Rows(0).Item("DocName").ToString())
                    Html = Html.Replace("[DocQualification]", dtDoc.Rows(0).Item("DocQualification").ToString())
                    Html = Html.Replace("[Speciality]", dtDoc.Rows(0).Item("DocSpeciality").ToString())
                Else
                    Html = Html.Replace("[DoctorName]", "")
                    Html = Html.Replace("[DocQualification]", "")
                    Html = Html.Replace("[Speciality]", "")
                End If
                Html = Html.Replace("[SourceOfInromation]", dtPat.Rows(0).Item("SOURCEOFINFORMATION").ToString())
                Html = Html.Replace("[Nationality]", dtPat.Rows(0).Item("PTC_NATIONALITY").ToString())
                Html = Html.Replace("[Religion]", dtPat.Rows(0).Item("RELIGION").ToString())
                Html = Html.Replace("[Occupation]", dtPat.Rows(0).Item("OCCUPATION").ToString())
                Html = Html.Replace("[MStatus]", dtPat.Rows(0).Item("MARRITALSTATUS").ToString())
                Html = Html.Replace("[NextKin]", dtPat.Rows(0).Item("NEXTOFKIN").ToString())
                Html = Html.Replace("[Relation]", dtPat.Rows(0).Item("KINRELATION").ToString())
                ' The print timestamp uses server local time on a 12-hour clock. For example,
                ' 14:05:09 on 7 June 2024 becomes "07/06/2024 02:05:09 PM".
                Html = Html.Replace("[PrintDate]", Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                Dim RegisterDate As String
                If IsDBNull(dtPat.Rows(0).Item("PTD_DATE")) Then
                    RegisterDate = ""
                Else
                    RegisterDate = CDate(dtPat.Rows(0).Item("PTD_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                End If

                Html = Html.Replace("[RegDate]", RegisterDate)
                ' The logged-in user's name is read from session state and proper-cased, so "JOHN
                ' SMITH" prints as "John Smith".
                Html = Html.Replace("[UserName]", StrConv(Session("UserName"), vbProperCase))
            End If
            Dim sr As New StringWriter()
            Dim writer As New HtmlTextWriter(sr)
            Dim Address As String = ""
            ' [InsuranceProvider] is always blanked, and this runs whether or not a patient row
            ' was found.
            Html = Html.Replace("[InsuranceProvider]", "")
            Dim strdiag As StringBuilder = New StringBuilder
            Dim Isdiasecondary As Boolean = False
            Dim IsdiaPrimary As Boolean = False

            Dim objSurBLL As New SurgeryRequestBLL
            ' Diagnoses are fetched only when SrSlno is present and non-empty. Otherwise dt stays
            ' Nothing, and the table markup and the loop below treat that the same as no rows.
            If Not IsNothing(Request.QueryString("SrSlno")) Then
                If Request.QueryString("SrSlno").Length > 0 Then
                    dt = objSurBLL.GetSurgeryDiagnosis(Request.QueryString("SrSlno"), Request.QueryString("srCode"))
                End If
            End If


            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                strdiag.AppendLine(" <table class='TableData' style='width:100%;border-top: 1px solid black;    margin-left: -3px;'>")
                strdiag.AppendLine("<tr><td  colspan='2' style='color: #0063C6 ; height: 25px; margin-bottom: 5px;font-weight: bold;'>Diagnosis</td></tr>")
            End If
            ' Select with an empty filter and an SDN_PRIMARY sort returns every row in ascending
            ' order, so principal rows (1) come before secondary rows (2). When dt is Nothing, an
            ' empty array is used and the loop does not run.
            For Each rowitem As DataRow In If(dt Is Nothing, New DataRow() {}, dt.Select("", "SDN_PRIMARY"))

                strdiag.AppendLine("    <tr>")
                ' Only the first SDN_PRIMARY = 2 row is labelled "Secondary Diagnosis", and later
                ' secondary rows get an empty label cell. For example, the values 1, 1, 2, 2 give
                ' Principal, Principal, Secondary, blank. Any value other than 1 or 2 also gets a
                ' blank cell.
                If rowitem.Item("SDN_PRIMARY") = 2 And Not Isdiasecondary Then
                    Isdiasecondary = True
                    strdiag.AppendLine("   <td style='width:15%;' >Secondary Diagnosis </td>")
                Else
                    If rowitem.Item("SDN_PRIMARY") = 1 Then
                        strdiag.AppendLine("   <td>Principal Diagnosis </td>")
                    Else
                        strdiag.AppendLine("   <td>&nbsp;</td>")
                    End If
                End If


                ' When SDN_REPORT is 1, the code cell is prefixed with a "?" marker. Any other
                ' value leaves the cell unmarked.
                If rowitem.Item("SDN_REPORT") = 1 Then
                    strdiag.AppendLine("<td>? ")
                Else
                    strdiag.AppendLine("<td> ")
                End If

                strdiag.AppendLine("<b>" & rowitem.Item("IC_CODE") & "</b>" & " - " & rowitem.Item("ICC_DESC") & "</td></tr>")
            Next
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                strdiag.AppendLine("</table>")
            End If
            ' When there are no diagnosis rows, strdiag is empty, so [Diagnosis] is removed with
            ' no table left behind.
            Html = Html.Replace("[Diagnosis]", strdiag.ToString())

            Dim strAllergies As StringBuilder = New StringBuilder
            Dim AllergiesBll As New AllergiesBLL
            Dim drAllergies As DataTable = New DataTable
            strAllergies.Clear()
            strAllergies.Append("")
            ' dt is reused for the "D" allergy rows, listed under "Allergic to". drAllergies holds
            ' the "X" rows, listed under "Other Allergies". Each list is wrapped in its own table
            ' only when it has rows.
            dt = AllergiesBll.RetrieveAsDt(Request.QueryString("PT_NO"), 50, "D")
            drAllergies = AllergiesBll.RetrieveAsDt(Request.QueryString("PT_NO"), 50, "X")

            If dt.Rows.Count > 0 Then
                strAllergies.AppendLine(" <table class='TableData' style='width:100%;border-top: 1px solid black;    margin-left: -3px;'>")
            End If

            ' i numbers the entries from 1 within each allergy list and is reset before the second
            ' list.
            Dim i As Integer = 1
            If dt.Rows.Count > 0 Then
                strAllergies.AppendLine("    <tr>")
                strAllergies.AppendLine("   <td  style='color: red; height: 25px; margin-bottom: 5px;font-weight: bold;'>Allergic to</td>")
                strAllergies.AppendLine("   </tr>")
            End If
            For Each drow As DataRow In dt.Rows
                strAllergies.AppendLine("    <tr>")
                ' StrConv mode 3 is proper case. MedicineItem is added in parentheses only when it
                ' is not null. For example, GenericName "AMOXICILLIN" with MedicineItem "AMOXIL"
                ' becomes "1. Amoxicillin (Amoxil) ".
                strAllergies.AppendLine("   <td>" & i & ". " & StrConv(drow("GenericName") & IIf(IsDBNull(drow("MedicineItem")), "", " (" & drow("MedicineItem") & ") "), 3) & "</td>")
                strAllergies.AppendLine("   </tr>")
                i = i + 1
            Next
            If dt.Rows.Count > 0 Then
                strAllergies.AppendLine(" </table>")
            End If

            If drAllergies.Rows.Count > 0 Then
                strAllergies.AppendLine(" <table class='TableData' style='width:100%;'>")
            End If
            i = 1
            If drAllergies.Rows.Count > 0 Then
                strAllergies.AppendLine("    <tr>")
                strAllergies.AppendLine("   <td  class='PrintSubTitle'>Other Allergies</td>")
                strAllergies.AppendLine("   </tr>")
            End If
            For Each drow As DataRow In drAllergies.Rows
                strAllergies.AppendLine("    <tr>")
                ' Unlike the first list, both fields are always printed here. The type is followed
                ' by the other-allergy text in parentheses, and the whole entry is proper-cased.
                strAllergies.AppendLine("   <td>" & i & ". " & StrConv(drow("ALGYTYPE") & " (" & drow("OtherAllergy") & ") ", 3) & "</td>")
                strAllergies.AppendLine("   </tr>")
                i = i + 1
            Next
            If drAllergies.Rows.Count > 0 Then
                strAllergies.AppendLine(" </table>")
            End If


            Html = Html.Replace("[Allergies]", strAllergies.ToString())

            ' The surgery request details are fetched by SrSlno, and only the first row is used.
            ' Each section below builds its table only when that row exists, and otherwise
            ' replaces its placeholder with an empty string.
            Dim dtSurgery = New DataTable
            dtSurgery = objSurBLL.GetSurgeryRequestDetails(Request.QueryString("SrSlno"))

            Dim Surgery As String = ""
            If dtSurgery.Rows.Count > 0 Then
                Surgery = "<table width='100%' border='0' rules='all' cellpadding='0' cellspacing='0' style='margin-top:8px;margin-left:0px;'> "
                Surgery &= "<tr style='width:100%'>"
                Surgery &= "<td style='text-align:center;width:50%'>Date:"
                ' The request date is shown with the time on a 12-hour clock, for example
                ' "07/06/2024 02:05:09 PM".
                Surgery &= objGen.GetDateString(dtSurgery.Rows(0).Item("ReqDate"), "dd/MM/yyyy hh:mm:ss tt")

                Surgery &= "</td>"
                Surgery &= "<td style='text-align:center;width:50%'>Surgeon:"
                Surgery &= dtSurgery.Rows(0).Item("ReqDoc")
                Surgery &= "</td>"
                Surgery &= "</tr>"
                Surgery &= "</table>"
            End If
            Html = Html.Replace("[SurgInfo]", Surgery)

            Surgery = ""
            If dtSurgery.Rows.Count > 0 Then
                Surgery = "<table width='100%' border='0' rules='all' cellpadding='0' cellspacing='0' style='margin-top:8px;margin-left:0px;margin-left: -3px;    border-top: 1px solid black;'> "
                Surgery &= "<tr><td style='text-align:left;height: 70px;vertical-align: top;    padding-top: 5px;'>Procedure to be performed:(Please include site of surgery e.g. left or right arm/leg)"

                Surgery &= "<br />"
                Surgery &= dtSurgery.Rows(0).Item("SurgDesc")
                Surgery &= "</td>"
                Surgery &= "</tr>"
                Surgery &= "</table>"
            End If
            Html = Html.Replace("[Procedure]", Surgery)

            Surgery = ""
            If dtSurgery.Rows.Count > 0 Then
                Surgery = "<table width='100%' border='0' rules='all' cellpadding='0' cellspacing='0' style='margin-top:8px;margin-left:0px;margin-left: -3px;    border-top: 1px solid black;' > "
                Surgery &= "<tr>"
                Surgery &= "<td style='text-align:left;height: 20px;vertical-align: top;    padding-top: 5px;'><b>Date of Procedure:</b>"


                ' A null SchDate prints "Non-Confirmed". A set value is split across two sections:
                ' its date part goes here and its time part goes into [ProTime].
                Surgery &= If(IsDBNull(dtSurgery.Rows(0).Item("SchDate")), "Non-Confirmed", objGen.GetDateString(dtSurgery.Rows(0).Item("SchDate"), "dd/MM/yyyy"))

                Surgery &= "</td>"
                Surgery &= "</tr>"
                Surgery &= "</table>"
            End If
            Html = Html.Replace("[ProDate]", Surgery)

            Surgery = ""
            If dtSurgery.Rows.Count > 0 Then
                Surgery = "<table width='100%' border='0' rules='all' cellpadding='0' cellspacing='0' style='margin-top:8px;margin-left:0px; margin-left: -3px;    border-top: 1px solid black;' > "
                Surgery &= "<tr>"
                Surgery &= "<td style='text-align:left;height: 20px;vertical-align: top;    padding-top: 5px;'><b>Time of Procedure:</b>"

                ' This reads the same SchDate as the date section but keeps only the time, so a
                ' scheduled 09:30 prints as "09:30:00 AM".
                Surgery &= If(IsDBNull(dtSurgery.Rows(0).Item("SchDate")), "Non-Confirmed", objGen.GetDateString(dtSurgery.Rows(0).Item("SchDate"), "hh:mm:ss tt"))

                Surgery &= "</td>"
                Surgery &= "</tr>"
                Surgery &= "</table>"
            End If
            Html = Html.Replace("[ProTime]", Surgery)

            Surgery = ""
            If dtSurgery.Rows.Count > 0 Then
                Surgery = "<table width='100%' border='0' rules='all' cellpadding='0' cellspacing='0' style='margin-top:8px;margin-left:0px; margin-left: -3px;    border-top: 1px solid black;' > "
                Surgery &= "<tr>"
                Surgery &= "<td style='text-align:left;height: 20px;vertical-align: top;    padding-top: 5px;'><b>Duration of procedure:</b>"

                ' The duration is concatenated directly before "Hrs" with no space, so a value of
                ' 2 prints as "2Hrs".
                Surgery &= dtSurgery.Rows(0).Item("SurgDuration")
                Surgery &= "Hrs"
                Surgery &= "</td>"
                Surgery &= "</tr>"
                Surgery &= "</table>"
            End If
            Html = Html.Replace("[Duration]", Surgery)


            Surgery = ""
            If dtSurgery.Rows.Count > 0 Then
                Surgery = "<table width='100%' border='0' rules='all' cellpadding='0' cellspacing='0' style='margin-top:8px;margin-left:0px;margin-left: -3px;    border-top: 1px solid black;' > "
                Surgery &= "<tr>"
                Surgery &= "<td style='text-align:left;height: 70px;vertical-align: top;    padding-top: 5px;'><b>Anesthesia Required:</b>"

                Surgery &= dtSurgery.Rows(0).Item("AncDesc")
                Surgery &= "</td>"
                Surgery &= "</tr>"
                Surgery &= "</table>"
            End If
            Html = Html.Replace("[Anesthesia]", Surgery)

            Surgery = ""
            If dtSurgery.Rows.Count > 0 Then
                ' The special requests section is emitted only when SRC_REMARKS is non-null. The
                ' remarks are HTML-encoded, so angle brackets in free text show as characters
                ' rather than markup.
                If Not IsDBNull(dtSurgery.Rows(0).Item("SRC_REMARKS")) Then
                    Surgery = "<table width='100%' border='0' rules='all' cellpadding='0' cellspacing='0' style='margin-top:8px;margin-left:0px;margin-left: -3px;    border-top: 1px solid black;'> "
                    Surgery &= "<tr>"
                    Surgery &= "<td style='text-align:left;height: 70px;vertical-align: top;    padding-top: 5px;'><b>Special Requests: (Instruments,implants,blood,etc.)</b>"

                    Surgery &= "</td>"
                    Surgery &= "</tr>"
                    Surgery &= "<tr>"
                    Surgery &= "<td>"
                    Surgery &= HttpUtility.HtmlEncode(dtSurgery.Rows(0).Item("SRC_REMARKS").ToString())
                    Surgery &= "</td>"
                    Surgery &= "</tr>"
                    Surgery &= "</table>"
                End If
            End If
            Html = Html.Replace("[Special]", Surgery)

            Surgery = ""
            If dtSurgery.Rows.Count > 0 Then
                ' The payment type section appears only when SPC_DESC is non-null. Otherwise
                ' [Payment] becomes empty.
                If Not IsDBNull(dtSurgery.Rows(0).Item("SPC_DESC")) Then
                    Surgery = "<table width='100%' border='0' rules='all' cellpadding='0' cellspacing='0' style='margin-top:8px;margin-left:0px;margin-left: -3px;    border-top: 1px solid black;'> "
                    Surgery &= "<tr>"
                    Surgery &= "<td style='text-align:left;height: 70px;vertical-align: top;    padding-top: 5px;'><b>Payment Type:</b>"

                    Surgery &= dtSurgery.Rows(0).Item("SPC_DESC")
                    Surgery &= "</td>"
                    Surgery &= "</tr>"
                    Surgery &= "</table>"
                End If
            End If
            Html = Html.Replace("[Payment]", Surgery)

            ' Any placeholder the template holds that was not replaced above reaches the page as
            ' literal bracket text.
            PrintAreaDiv.InnerHtml = Html

        Catch ex As Exception
            Dim objGen As GenFunction = New GenFunction()
            ' The log entry combines the method name found through reflection, the exception
            ' message and the raw request URL, and the exception itself is passed along.
            objGen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex)
        End Try
    End Sub

#End Region

#Region "Lab And Radiology Reports"
    ''' <summary>
    ''' With textselectable set, every attribute-less "&lt;div&gt;" becomes a div with the
    ''' selectdashBoard class, while divs that already have attributes are left as they are. Without
    ''' the flag, the input is returned unchanged, and a Nothing input comes back as Nothing. If the
    ''' replacement throws, the error is logged and an empty string is returned.
    ''' </summary>
    Function GetRadiologyResultHtml(ByVal input As String, Optional ByVal textselectable As Boolean = False) As String
        Dim objGen = New GenFunction
        Try
            If textselectable Then
                Return input.Replace("<div>", "<div class='selectdashBoard'>")
            End If
            Return input
        Catch ex As Exception
            objGen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same transformation as the radiology version: the "&lt;div&gt;" tags gain the
    ''' selectdashBoard class only when textselectable is True. On an exception it logs and returns
    ''' an empty string.
    ''' </summary>
    Function GetLabResultHtml(ByVal input As String, Optional ByVal textselectable As Boolean = False) As String
        Dim objGen = New GenFunction
        Try
            If textselectable Then
                Return input.Replace("<div>", "<div class='selectdashBoard'>")
            End If
            Return input
        Catch ex As Exception
            objGen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex)
            Return ""
        End Try
    End Function

#End Region

#Region "DischargeSummary"
    ''' <summary>
    ''' Builds the printable patient file page. It loads DSPatientFile.htm, fills in hospital,
    ''' patient and doctor details, and then renders one image block for each stored discharge file
    ''' whose PFILEID appears in the imgCode list. On an exception it logs and leaves PrintAreaDiv
    ''' unassigned.
    ''' </summary>
    Private Sub LoadDSPatientFile()
        Try
            spTitle.InnerText = "Patient Files"
            Dim objGen = New GenFunction
            Dim dt As New DataTable
            Dim Html As String = ""
            Dim fi As IO.FileInfo
            Dim readerDocument As IO.StreamReader
            Dim docDate As String = ""
            Dim docDesc As String = ""
            Dim strPatient As New StringBuilder
            strPatient.Append("")
            Dim path As String = Server.MapPath("~") & "\html\"
            fi = New FileInfo(path & "DSPatientFile.htm")
            readerDocument = fi.OpenText()
            ' As in the surgery report, the template text is HtmlDecoded before the hospital,
            ' patient and doctor placeholders are replaced.
            Html = Server.HtmlDecode(readerDocument.ReadToEnd())
            readerDocument.Close()
            objGen.HospitalInformation(Html)
            PatientDetails(Html)

            Dim sr As New StringWriter()
            Dim writer As New HtmlTextWriter(sr)

            Dim objPatBll As New PatientFileBLL
            Dim objDSBLL As New DischargeSummaryBLL
            Dim recordCount As Integer = 0
            Dim objPFILE As New PhyFileBLL
            Dim objSettingsDto As New HospitalSettingsDto
            Dim objSettings = New SettingsBLL

            Dim objDto As New DoctorDto
            Dim objDocBLl As New DoctorBLL
            Dim CtFilters As New Criteria
            CtFilters.Add("DoCode", "=", Request.QueryString("DoCode"))
            ' The doctor is chosen by DoCode, and the first match is taken. When there is no
            ' match, a new DoctorDto is used, so the three replacements read from an object rather
            ' than from Nothing.
            objDto = objDocBLl.Retrieve(CtFilters).ElementAtOrDefault(0)
            If objDto Is Nothing Then objDto = New DoctorDto
            Html = Html.Replace("[DoctorName]", objDto.DocName.ToString())
            Html = Html.Replace("[DocQualification]", objDto.DocQualification.ToString())
            Html = Html.Replace("[Speciality]", objDto.Speciality.ToString())

            ' imgCode holds IDs separated by hyphens. For example, "12-15-20" becomes
            ' {"12","15","20"}. Each token is compared through Val, so a non-numeric token counts
            ' as 0.
            Dim strImglist() As String = Request.QueryString("imgCode").Split("-"c)

            ' A missing PatientFileFolder setting falls back to "DischargeSummaryFiles/". An empty
            ' setting gives no folder prefix, and any other value gets a trailing slash, so
            ' "PatFiles" becomes "PatFiles/".
            Dim strSavedLocation As String = ConfigurationManager.AppSettings("PatientFileFolder")
            If IsNothing(strSavedLocation) Then
                strSavedLocation = "DischargeSummaryFiles/"
            ElseIf String.IsNullOrEmpty(strSavedLocation) Then
                strSavedLocation = ""
            Else
                strSavedLocation = strSavedLocation & "/"
            End If

            Dim strImgPath As String
            ' The patient folder is the base folder plus the trimmed-free PT_NO plus a slash, for
            ' example "PatFiles/P001/". The image URL then joins the hospital WebImagePath, a
            ' slash, this folder, another slash and the stored file name.
            strImgPath = strSavedLocation & Request.QueryString("PT_NO") & "/"
            objSettingsDto = objSettings.GetHospitalSettings
            dt = objDSBLL.Loadfile(Request.QueryString("PT_NO").Trim, Request.QueryString("dsslno"))

            If dt.Rows.Count > 0 Then
                strPatient.AppendLine("        <div id='DivFileList' style='width:100%;'>")
                Dim MainImageWidth As String = "100%"

                ' When nRows is "2", each image block is 45% wide, so two floated blocks fit on a
                ' line. Any other value gives full-width blocks, one per line.
                If Request.QueryString("nRows") = "2" Then
                    MainImageWidth = "45%"
                End If
                ' Every file row is checked against every requested ID. Output follows the row
                ' order of the table, not the order in imgCode. A row is rendered once per
                ' matching token, so an ID repeated in imgCode shows that image twice.
                For Each dtr As DataRow In dt.Select()

                    For Each itm As String In strImglist
                        If (dtr("PFILEID") = Val(itm)) Then
                            strPatient.AppendLine(" <div id='imgFile' style='float:left;page-break-inside:avoid;margin-left:10px;width:" & MainImageWidth & ";text-align:center;border: none;' >")
                            ' The image source and the description are HTML-encoded before
                            ' insertion. The document date line is added only when DOCDATE is
                            ' non-null.
                            strPatient.AppendLine(" <input  style='margin-left:10px;' type='image' src='" & Server.HtmlEncode(objSettingsDto.WebImagePath & "/" & strImgPath & "/" & dtr("FTPFILENAME").ToString()) & "' id='' />")
                            strPatient.AppendLine("<div style='text-align:center;white-space: normal;'><br /><b>" & Server.HtmlEncode(dtr("DESCRIPTION").ToString()) & " <b />")

                            If IsDBNull(dtr("DOCDATE")) = False Then
                                strPatient.AppendLine("<br /><b>Document Date:" & objGen.GetDateString(dtr("DOCDATE"), "dd/MM/yyyy") & "<b />")
                            End If
                            strPatient.AppendLine("</div></div>")
                        End If
                    Next
                    recordCount = recordCount + 1
                Next
                strPatient.AppendLine("    </div>")
            End If
            ' When Loadfile returns no rows, strPatient is still empty, so [Details] is removed
            ' with no file list left behind.
            Html = Html.Replace("[Details]", strPatient.ToString())
            PrintAreaDiv.InnerHtml = Html
        Catch ex As Exception
            Dim objGen As GenFunction = New GenFunction()
            objGen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex)
        End Try
    End Sub

#End Region

End Class
