Imports System.Web.UI
Imports System.IO
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Data
Imports System.Reflection
Imports System.Web

Partial Public Class EMR_PrintPreview

    Inherits System.Web.UI.Page

#Region "Eye Examination Aditional Services and medicine summary"
    Private Sub LoadEyeExaminationSummary(Optional ByVal Mode As String = "")
        Dim insurancebill As New Cylaza.Sysatro.CAS.Domain.InsuranceBLL
        Dim patientbll As New Cylaza.Sysatro.CAS.Domain.PatientBLL
        Dim hospitalbll As New Cylaza.Sysatro.CAS.Domain.HospitalBLL
        Dim ptdata As New DataTable
        Dim strHTMLString As String = ""
        Dim DOBTD As String
        Dim strList As String = ""
        Dim doctorList As New DataTable
        Dim doctorbll As New DoctorBLL
        Dim patientbll1 As New Cylaza.Sysatro.CAS.Domain.SettingsBLL
        Dim General As New GenFunction

        Try

            spTitle.InnerText = ""

            Dim HTMLReader As StreamReader
            ' The template is read from the "html" folder under the application root, so
            ' EyeExamSummary.html must be deployed there or the open throws and only the log entry
            ' is written.
            Dim strFilename As String = String.Concat(Server.MapPath("~"), "\html\")

            Dim TemplateInfo As New FileInfo(String.Concat(strFilename, "EyeExamSummary.html"))
            HTMLReader = TemplateInfo.OpenText()
            ' The template is HTML-decoded once, as it is read, so entities in the file are plain
            ' characters before any placeholder is replaced. Values inserted later are not decoded
            ' again.
            strHTMLString = Server.HtmlDecode(HTMLReader.ReadToEnd())
            HTMLReader.Close()

            ' These two client scripts hide the period selector and strip line breaks from the
            ' dashboard, so only the print area keeps its layout.
            RunScript("$('#divPeriod').hide();", True)
            RunScript("$('#divDashboard').find('br').remove();", True)

            ptdata = patientbll.GetPatientById(Request("Pt_No"), "", "", "", "")
            Dim opconsultBLL As New OpConsultBLL
            Dim opconsultdto As New OpConsultDto
            ' Single quotes in DoCode are doubled before the code is put into the filter text,
            ' e.g. O'N becomes O''N. A missing DoCode becomes an empty code, which is still used
            ' as the filter.
            doctorList = doctorbll.GetDatatable("A.DO_CODE = '" & ("" & Request("DoCode")).Replace("'", "''") & "'", "", "", "")

            ' With no patient row, every patient and doctor placeholder is left as literal
            ' bracketed text, but [Treatment] below is still filled.
            If ptdata.Rows.Count > 0 Then

                General.HospitalInformation(strHTMLString, "")


                ' The string from the request is converted to a number for this test, so only a
                ' value equal to 1 gives the emergency title. A missing value gives the normal
                ' title, and a non-numeric value throws into the Catch.
                If Request("er") = 1 Then
                    strHTMLString = strHTMLString.Replace("[Patient Treatment Summary]", "Emergency Record")
                Else
                    strHTMLString = strHTMLString.Replace("[Patient Treatment Summary]", "Patient Treatment Summary")
                End If
                strHTMLString = strHTMLString.Replace("[PatientID]", ptdata.Rows(0)("PT_NO"))
                strHTMLString = strHTMLString.Replace("[PatientName]", StrConv(ptdata.Rows(0)("PTC_PTNAME"), vbProperCase))
                ' The comma is added only when both parts are present. Otherwise the parts are
                ' joined directly and a DBNull part becomes an empty string, e.g. "A" with a null
                ' second part gives "A".
                If Not IsDBNull(ptdata.Rows(0)("PTC_LOADD1")) And Not IsDBNull(ptdata.Rows(0)("PTC_LOADD2")) Then
                    strHTMLString = strHTMLString.Replace("[Address1]", ptdata.Rows(0)("PTC_LOADD1").ToString & "," & ptdata.Rows(0)("PTC_LOADD2").ToString)
                Else
                    strHTMLString = strHTMLString.Replace("[Address1]", ptdata.Rows(0)("PTC_LOADD1").ToString & ptdata.Rows(0)("PTC_LOADD2").ToString)
                End If
                If Not IsDBNull(ptdata.Rows(0)("PTC_LOADD3")) And Not IsDBNull(ptdata.Rows(0)("PTC_LOADD4")) Then
                    strHTMLString = strHTMLString.Replace("[Address2]", ptdata.Rows(0)("PTC_LOADD3").ToString & "," & ptdata.Rows(0)("PTC_LOADD4").ToString)
                Else
                    strHTMLString = strHTMLString.Replace("[Address2]", ptdata.Rows(0)("PTC_LOADD3").ToString & ptdata.Rows(0)("PTC_LOADD4").ToString)
                End If
                strHTMLString = strHTMLString.Replace("[Sex]", GetGender(ptdata.Rows(0)("PTC_SEX")))
                strHTMLString = strHTMLString.Replace("[Age]", ptdata.Rows(0)("PtAge"))
                If IsDBNull(ptdata.Rows(0)("PTD_DOB")) Then
                    strHTMLString = strHTMLString.Replace("[DOB]", "")
                Else
                    ' The invariant culture with the dd/MM/yyyy pattern keeps the day-month order
                    ' the same on every server. A null birth date empties the placeholder instead.
                    strHTMLString = strHTMLString.Replace("[DOB]", CDate(ptdata.Rows(0)("PTD_DOB")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                End If
                If ("" & Request("VisitDate")).Trim().Length > 0 Then
                    ' The visit date is not parsed. It is HTML-encoded and printed exactly as the
                    ' request supplies it.
                    strHTMLString = strHTMLString.Replace("[DoVisit]", Server.HtmlEncode(Request("VisitDate")))
                Else
                    strHTMLString = strHTMLString.Replace("[DoVisit]", "")
                End If
                strHTMLString = strHTMLString.Replace("[Home]", ptdata.Rows(0)("PTC_LOPHONE").ToString)
                strHTMLString = strHTMLString.Replace("[Work]", ptdata.Rows(0)("PT_NO"))
                strHTMLString = strHTMLString.Replace("[Email]", ptdata.Rows(0)("PTC_EMAIL").ToString)
                strHTMLString = strHTMLString.Replace("[Mobile]", ptdata.Rows(0)("PTC_MOBILE").ToString)
                ' Doctor fields come from the first matching row only. When no doctor matches,
                ' these placeholders stay as bracketed text.
                If doctorList.Rows.Count > 0 Then
                    strHTMLString = strHTMLString.Replace("[DoctorName]", doctorList.Rows(0)("SalutAlias").ToString & " " & doctorList.Rows(0)("DocName").ToString)


                    strHTMLString = strHTMLString.Replace("[DSALU]", doctorList.Rows(0)("SalutAlias").ToString)
                    strHTMLString = strHTMLString.Replace("[MEDICALOFFICER]", doctorList.Rows(0)("DocName").ToString)
                    strHTMLString = strHTMLString.Replace("[DEPARTMENT]", doctorList.Rows(0)("DocSpeciality").ToString)
                    Dim strDefaultDocLabel As String = patientbll1.GetDoctorSettings(doctorList.Rows(0)("DoCode")).DefaultDocLabel
                    ' An empty label in the doctor's settings falls back to the word "Doctor".
                    If strDefaultDocLabel.Length <= 0 Then
                        strDefaultDocLabel = "Doctor"
                    End If
                    strHTMLString = strHTMLString.Replace("[Doctor Label]", strDefaultDocLabel)
                    strHTMLString = strHTMLString.Replace("[DocQualification]", doctorList.Rows(0)("DocQualification").ToString)
                    strHTMLString = strHTMLString.Replace("[Speciality]", doctorList.Rows(0)("DocSpeciality").ToString)
                End If


                strHTMLString = strHTMLString.Replace("[SourceOfInromation]", ptdata.Rows(0)("SOURCEOFINFORMATION").ToString)
                strHTMLString = strHTMLString.Replace("[Nationality]", ptdata.Rows(0)("PTC_NATIONALITY").ToString)
                strHTMLString = strHTMLString.Replace("[Religion]", ptdata.Rows(0)("RELIGION").ToString)
                strHTMLString = strHTMLString.Replace("[Region]", ptdata.Rows(0)("REGION").ToString)

                strHTMLString = strHTMLString.Replace("[Occupation]", ptdata.Rows(0)("OCCUPATION").ToString)
                strHTMLString = strHTMLString.Replace("[MStatus]", ptdata.Rows(0)("MARRITALSTATUS").ToString)
                strHTMLString = strHTMLString.Replace("[NextKin]", ptdata.Rows(0)("NEXTOFKIN").ToString)
                strHTMLString = strHTMLString.Replace("[Relation]", ptdata.Rows(0)("KINRELATION").ToString)

                ' The print time is taken at render time in the invariant culture, so the AM/PM
                ' marker does not change with the server locale.
                strHTMLString = strHTMLString.Replace("[PrintDate]", Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))

                If IsDBNull(ptdata.Rows(0)("PTD_DATE")) Then
                    DOBTD = ""
                Else
                    ' The registration date uses the same invariant dd/MM/yyyy format, and a null
                    ' date leaves [RegDate] empty.
                    DOBTD = CDate(ptdata.Rows(0)("PTD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                End If
                strHTMLString = strHTMLString.Replace("[RegDate]", DOBTD)
                ' The logged-in user's name from the session is printed in proper case, e.g. "john
                ' smith" becomes "John Smith".
                strHTMLString = strHTMLString.Replace("[UserName]", StrConv(Session("UserName"), vbProperCase))
            End If

            Dim _stringWriter As New IO.StringWriter
            Dim _htmlTextWriter As New HtmlTextWriter(_stringWriter)
            Dim strTreatmentID As String = ""
            Dim PrintDate As String = ""
            Dim strTreatment As String = ""
            ' The treatment markup is built by EyeExamSummary from the same patient, doctor and
            ' visit values in the query string. It is inserted after every other replacement, so
            ' bracketed text inside it that looks like an earlier placeholder is kept as it is.
            strTreatment = EyeExamSummary(Request("Pt_No"), Request("DoCode"), Request("VisitNo"), Request("Type"))
            strHTMLString = strHTMLString.Replace("[Treatment]", strTreatment)
            ' The print area is assigned only when every step above succeeds. If any step throws,
            ' the div keeps the content it had before.
            PrintAreaDiv.InnerHtml = strHTMLString
        Catch ex As Exception
            Dim Gen As New GenFunction
            ' The log entry holds the method name, the exception message and the raw request URL,
            ' which is enough to replay the failing print request.
            Gen.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region
End Class
