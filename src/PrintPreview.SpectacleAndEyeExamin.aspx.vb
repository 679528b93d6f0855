Imports System.IO


Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Collections.Generic

Imports DataTable = System.Data.DataTable
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core

Imports System.Text
Imports System.Web.UI.HtmlControls


Partial Class EMR_PrintPreview

    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fills the SpectaclePescription.htm template from the first row of the spectacle prescription
    ''' and shows the result in PrintAreaDiv. Lens values that are present are printed at two
    ''' decimals with an explicit "+" on positives. Optional columns that are DBNull replace their
    ''' token with an empty string so that no raw token is printed. Any exception is logged, and
    ''' PrintAreaDiv is then left as it was.
    ''' </summary>
    Private Sub Spectacleprescription(_ptno As String, _vscslno As String, _docode As String, _pttype As String)
        Dim dtDB As New DataTable
        Dim obj As New HospitalBLL
        Dim objPt As New PatientBLL
        Dim dtTrtHead As New DataTable
        Dim dtHead As DataTable
        Dim sHead As String = ""
        Dim sPath As String
        Dim objSetting As SettingsBLL
        Dim dtClinic As DataTable
        Dim objSetRtf As SpectacleDto
        Dim strDefStatus As String = ""
        Dim sQuery As String = ""
        Dim dtDefaultStatus As DataTable
        Dim objBLL As SpectacleBLL
        Dim strContents As String = ""

        Dim DateVisit As String = ""
        Dim Versionparameter As String = ""
        Dim strSearch As String = ""
        Dim filename As String = ""
        objSetRtf = New SpectacleDto
        objBLL = New SpectacleBLL
        objSetting = New SettingsBLL
        dtClinic = New DataTable
        Dim txtVitalInfo As New Text.StringBuilder
        Dim fv As New GenFunction
        Try
            Dim Sr As StreamReader


            ' Hides divPeriod in the browser when the page's start-up scripts run.
            RunScript("$('#divPeriod').hide();", True)
            spTitle.InnerText = ""
            ' Templates live in the html folder under the application root; the file name is
            ' appended below.
            sPath = Server.MapPath("~") & "\html\"

            Versionparameter = Request.QueryString("type")
            filename = "SpectaclePescription.htm"
            Dim File1 As FileInfo
            File1 = New FileInfo(sPath & filename)

            Sr = File1.OpenText()
            ' The whole template is HTML-decoded once, before any placeholder is replaced, so
            ' values inserted afterwards are not decoded.
            strContents = Server.HtmlDecode(Sr.ReadToEnd())
            Sr.Close()
            fv.HospitalInformation(strContents, "")
            ' Heading and subtitle are fixed text and are filled whether or not a prescription row
            ' is found.
            strContents = strContents.Replace("[Heading]", "SPECTACLE PRESCRIPTION")
            strContents = strContents.Replace("[Subtitle]", "(As Per  Hospital Records)")

            Dim Strdocname As String = ""

            Dim vscslno As String

            Dim gender As String = ""
            Dim Sex As String = ""


            If _pttype = "OP" Then
                vscslno = "pt_no='" & _ptno & "'and do_code='" & _docode & "' and vsc_slno='" & _vscslno & "'"
                ' Outpatient prints ask for eye code 0.
                dtDB = objBLL.GetSpectaclePrescriptionforprint(_ptno, _vscslno, _docode, 0)

            Else

                ' Val gives 0 for a missing or non-numeric EyeCode, which is the same code the
                ' outpatient branch uses.
                Dim EYECD As Int64 = Val(Request("EyeCode"))
                dtDB = objBLL.GetSpectaclePrescriptionforprint(_ptno, _vscslno, _docode, EYECD)

            End If
            ' Without a row, the template is still shown below, with its patient and lens tokens
            ' left in place.
            If dtDB.Rows.Count > 0 Then
                ' Patient number, name, salutations, doctor and department are inserted without a
                ' DBNull check. A null in any of them fails the string conversion, which ends in
                ' the Catch and leaves the print area unset.
                strContents = strContents.Replace("[PTNO]", dtDB.Rows(0)("pt_no"))
                strContents = strContents.Replace("[PTNAME]", dtDB.Rows(0)("ptname"))
                If IsDBNull(dtDB.Rows(0)("ptn_yearage")) = False Then
                    ' Age gets a "Y" suffix, e.g. 42 becomes "42Y"; a null age prints nothing.
                    strContents = strContents.Replace("[AGE]", dtDB.Rows(0)("ptn_yearage") & "Y")
                Else
                    strContents = strContents.Replace("[AGE]", "")

                End If

                Sex = GetGender(dtDB.Rows(0)("PTC_SEX"))
                strContents = strContents.Replace("[SEX]", Sex)
                strContents = strContents.Replace("[PATSAL]", dtDB.Rows(0)("PatSacAlias"))
                strContents = strContents.Replace("[DSALU]", dtDB.Rows(0)("DocSacAlias"))
                strContents = strContents.Replace("[MEDICALOFFICER]", dtDB.Rows(0)("doc_name"))
                strContents = strContents.Replace("[DEPARTMENT]", dtDB.Rows(0)("department"))

                If IsDBNull(dtDB.Rows(0)("ptc_mobile")) = False Then
                    strContents = strContents.Replace("[MOBILE]", dtDB.Rows(0)("ptc_mobile"))
                Else
                    strContents = strContents.Replace("[MOBILE]", "")
                End If
                Dim address As String = ""
                If IsDBNull(dtDB.Rows(0)("ptc_loadd1")) = False Then
                    address = dtDB.Rows(0)("ptc_loadd1")
                End If
                If IsDBNull(dtDB.Rows(0)("ptc_loadd3")) = False Then
                    address = address & "," & dtDB.Rows(0)("ptc_loadd3")
                End If
                strContents = strContents.Replace("[ADDRESS]", address)

                ' Each sphere and cylinder is printed at two decimals, with "+" added only to
                ' positive values; negatives keep their own "-" and zero has no sign. For example,
                ' 0.75 gives "+0.75", -1.5 gives "-1.50" and 0 gives "0.00". The same pattern
                ' repeats for every lens cell below.
                If IsDBNull(dtDB.Rows(0)("eec_dvrsph")) = False Then
                    If Convert.ToDecimal(dtDB.Rows(0)("eec_dvrsph").ToString()) > 0 Then
                        strContents = strContents.Replace("[SPHDVR]", "+" & Convert.ToDecimal(dtDB.Rows(0)("eec_dvrsph")).ToString("0.00"))
                    Else
                        strContents = strContents.Replace("[SPHDVR]", Convert.ToDecimal(dtDB.Rows(0)("eec_dvrsph")).ToString("0.00"))
                    End If

                Else
                    strContents = strContents.Replace("[SPHDVR]", "")
                End If
                If IsDBNull(dtDB.Rows(0)("eec_dvrcyl")) = False Then
                    If Convert.ToDecimal(dtDB.Rows(0)("eec_dvrcyl")) > 0 Then
                        strContents = strContents.Replace("[CYLDVR]", "+" & Convert.ToDecimal(dtDB.Rows(0)("eec_dvrcyl")).ToString("0.00"))
                    Else
                        strContents = strContents.Replace("[CYLDVR]", Convert.ToDecimal(dtDB.Rows(0)("eec_dvrcyl")).ToString("0.00"))
                    End If

                Else
                    strContents = strContents.Replace("[CYLDVR]", "")

                End If

                ' Axis gets the HTML degree entity appended, so 90 prints as 90 followed by a
                ' degree sign.
                If IsDBNull(dtDB.Rows(0)("een_dvrAxis")) = False Then
                    strContents = strContents.Replace("[AXISDVR]", dtDB.Rows(0)("een_dvrAxis") & "&#176;")
                Else
                    strContents = strContents.Replace("[AXISDVR]", "")
                End If

                'Nvr
                If IsDBNull(dtDB.Rows(0)("eec_nvrsph")) = False Then
                    ' A positive near sphere also fills [SPHNVRADD] with "(Add)". Every branch
                    ' replaces both tokens, otherwise the raw token would be printed.
                    If Convert.ToDecimal(dtDB.Rows(0)("eec_nvrsph")) > 0 Then
                        strContents = strContents.Replace("[SPHNVR]", "+" & Convert.ToDecimal(dtDB.Rows(0)("eec_nvrsph")).ToString("0.00"))
                        strContents = strContents.Replace("[SPHNVRADD]", "(Add)")
                    Else
                        strContents = strContents.Replace("[SPHNVR]", Convert.ToDecimal(dtDB.Rows(0)("eec_nvrsph")).ToString("0.00"))
                        strContents = strContents.Replace("[SPHNVRADD]", "")
                    End If

                Else
                    strContents = strContents.Replace("[SPHNVR]", "")
                    strContents = strContents.Replace("[SPHNVRADD]", "")
                End If
                ' Near cylinder has no "(Add)" marker; only the near sphere carries it.
                If IsDBNull(dtDB.Rows(0)("eec_nvrcyl")) = False Then
                    If Convert.ToDecimal(dtDB.Rows(0)("eec_nvrcyl")) > 0 Then
                        strContents = strContents.Replace("[CYLNVR]", "+" & Convert.ToDecimal(dtDB.Rows(0)("eec_nvrcyl")).ToString("0.00"))
                    Else
                        strContents = strContents.Replace("[CYLNVR]", Convert.ToDecimal(dtDB.Rows(0)("eec_nvrcyl")).ToString("0.00"))
                    End If

                Else
                    strContents = strContents.Replace("[CYLNVR]", "")
                End If


                If IsDBNull(dtDB.Rows(0)("een_nvrAxis")) = False Then
                    strContents = strContents.Replace("[AXISNVR]", dtDB.Rows(0)("een_nvrAxis") & "&#176;")
                Else
                    strContents = strContents.Replace("[AXISNVR]", "")
                End If

                'Dvl
                If IsDBNull(dtDB.Rows(0)("eec_dvlsph")) = False Then
                    ' The left-eye distance cells follow the right-eye pattern exactly, with their
                    ' own placeholders.
                    If Convert.ToDecimal(dtDB.Rows(0)("eec_dvlsph")) > 0 Then
                        strContents = strContents.Replace("[SPHDVL]", "+" & Convert.ToDecimal(dtDB.Rows(0)("eec_dvlsph")).ToString("0.00"))
                    Else
                        strContents = strContents.Replace("[SPHDVL]", Convert.ToDecimal(dtDB.Rows(0)("eec_dvlsph")).ToString("0.00"))
                    End If

                Else
                    strContents = strContents.Replace("[SPHDVL]", "")
                End If
                If IsDBNull(dtDB.Rows(0)("eec_dvlcyl")) = False Then
                    If Convert.ToDecimal(dtDB.Rows(0)("eec_dvlcyl")) > 0 Then
                        strContents = strContents.Replace("[CYLDVL]", "+" & Convert.ToDecimal(dtDB.Rows(0)("eec_dvlcyl")).ToString("0.00"))
                    Else
                        strContents = strContents.Replace("[CYLDVL]", Convert.ToDecimal(dtDB.Rows(0)("eec_dvlcyl")).ToString("0.00"))
                    End If

                Else
                    strContents = strContents.Replace("[CYLDVL]", "")

                End If
                If IsDBNull(dtDB.Rows(0)("een_dvlAxis")) = False Then
                    strContents = strContents.Replace("[AXISDVL]", dtDB.Rows(0)("een_dvlAxis") & "&#176;")
                Else
                    strContents = strContents.Replace("[AXISDVL]", "")
                End If

                'Nvl
                If IsDBNull(dtDB.Rows(0)("eec_nvlsph")) = False Then
                    ' As on the right, a positive left near sphere adds "(Add)" through
                    ' [SPHNVLADD]; zero or a negative value leaves it blank.
                    If Convert.ToDecimal(dtDB.Rows(0)("eec_nvlsph")) > 0 Then
                        strContents = strContents.Replace("[SPHNVL]", "+" & Convert.ToDecimal(dtDB.Rows(0)("eec_nvlsph")).ToString("0.00"))
                        strContents = strContents.Replace("[SPHNVLADD]", "(Add)")
                    Else
                        strContents = strContents.Replace("[SPHNVL]", Convert.ToDecimal(dtDB.Rows(0)("eec_nvlsph")).ToString("0.00"))
                        strContents = strContents.Replace("[SPHNVLADD]", "")
                    End If

                Else
                    strContents = strContents.Replace("[SPHNVL]", "")
                    strContents = strContents.Replace("[SPHNVLADD]", "")
                End If
                If IsDBNull(dtDB.Rows(0)("eec_nvlcyl")) = False Then
                    If Convert.ToDecimal(dtDB.Rows(0)("eec_nvlcyl")) > 0 Then
                        strContents = strContents.Replace("[CYLNVL]", "+" & Convert.ToDecimal(dtDB.Rows(0)("eec_nvlcyl")).ToString("0.00"))
                    Else
                        strContents = strContents.Replace("[CYLNVL]", Convert.ToDecimal(dtDB.Rows(0)("eec_nvlcyl")).ToString("0.00"))
                    End If

                Else
                    strContents = strContents.Replace("[CYLNVL]", "")
                End If

                If IsDBNull(dtDB.Rows(0)("een_nvlAxis")) = False Then
                    strContents = strContents.Replace("[AXISNVL]", dtDB.Rows(0)("een_nvlAxis") & "&#176;")
                Else
                    strContents = strContents.Replace("[AXISNVL]", "")
                End If

                ' Vision values are inserted as stored, with no formatting or encoding.
                If IsDBNull(dtDB.Rows(0)("eec_nvlVision")) = False Then
                    strContents = strContents.Replace("[VISIONNVL]", dtDB.Rows(0)("eec_nvlVision"))
                Else
                    strContents = strContents.Replace("[VISIONNVL]", "")
                End If


                If IsDBNull(dtDB.Rows(0)("eec_dvlVision")) = False Then
                    strContents = strContents.Replace("[VISIONDVL]", dtDB.Rows(0)("eec_dvlVision"))
                Else
                    strContents = strContents.Replace("[VISIONDVL]", "")
                End If
                If IsDBNull(dtDB.Rows(0)("eec_dvrVision")) = False Then
                    strContents = strContents.Replace("[VISIONDVR]", dtDB.Rows(0)("eec_dvrVision"))
                Else
                    strContents = strContents.Replace("[VISIONDVR]", "")
                End If
                If IsDBNull(dtDB.Rows(0)("eec_nvrVision")) = False Then
                    strContents = strContents.Replace("[VISIONNVR]", dtDB.Rows(0)("eec_nvrVision"))
                Else
                    strContents = strContents.Replace("[VISIONNVR]", "")
                End If
                ' The print time uses the invariant culture, so the day/month/year pattern with a
                ' 12-hour clock and AM/PM marker does not change with the server's regional
                ' settings.
                strContents = strContents.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))

                If IsDBNull(dtDB.Rows(0)("UserName")) = False Then
                    ' The row's user name is proper-cased, e.g. "WARD CLERK" prints as "Ward
                    ' Clerk".
                    strContents = strContents.Replace("[UserName]", StrConv(dtDB.Rows(0)("UserName"), VbStrConv.ProperCase))
                Else
                    strContents = strContents.Replace("[UserName]", "")
                End If
                If IsDBNull(dtDB.Rows(0)("eec_IncreaseFact")) = False Then
                    ' Increase factor, bifocals and tint are inserted as stored, unformatted.
                    strContents = strContents.Replace("[INCFACT]", (dtDB.Rows(0)("eec_IncreaseFact")))
                Else
                    strContents = strContents.Replace("[INCFACT]", "")

                End If
                If IsDBNull(dtDB.Rows(0)("eec_Bifocals")) = False Then
                    strContents = strContents.Replace("[BIFOCALS]", (dtDB.Rows(0)("eec_Bifocals")))

                Else
                    strContents = strContents.Replace("[BIFOCALS]", "")

                End If
                If IsDBNull(dtDB.Rows(0)("eec_ipd")) = False Then
                    ' IPD gets a "mm" suffix, e.g. 62 prints as "62mm".
                    strContents = strContents.Replace("[IPD]", dtDB.Rows(0)("eec_ipd") & "mm")
                Else
                    strContents = strContents.Replace("[IPD]", "")
                End If
                If IsDBNull(dtDB.Rows(0)("eec_Tint")) = False Then
                    strContents = strContents.Replace("[TINT]", (dtDB.Rows(0)("eec_Tint")))
                Else
                    strContents = strContents.Replace("[TINT]", "")
                End If
                If IsDBNull(dtDB.Rows(0)("eec_Advice")) = False Then
                    ' Advice is the only field in this method passed through HtmlEncode, so markup
                    ' characters in it print as text.
                    strContents = strContents.Replace("[ADVICE]", Server.HtmlEncode(dtDB.Rows(0)("eec_Advice").ToString()))
                Else
                    strContents = strContents.Replace("[ADVICE]", "")

                End If

                If IsDBNull(dtDB.Rows(0)("Usc_Name")) = False Then
                    ' FirstEntryUserName comes from Usc_Name, a different column from the one
                    ' behind [UserName], and it is not proper-cased.
                    strContents = strContents.Replace("[FirstEntryUserName]", dtDB.Rows(0)("Usc_Name"))
                Else
                    strContents = strContents.Replace("[FirstEntryUserName]", "")
                End If
            End If
            ' This is set after the If, so the template is displayed even when no prescription row
            ' was found.
            PrintAreaDiv.InnerHtml = strContents


        Catch ex As Exception
            ' The log entry carries the method name, the exception message and the requested URL.
            ' Nothing is shown to the user, and the print area keeps its previous content.
            fv.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
    ''' <summary>
    ''' Builds the eye examination summary print. It loads EyeExaminSummary.html, fills patient
    ''' details from the Pt_No request value and doctor details from DoCode, then inserts the HTML
    ''' from EyeExaminSummary at [Treatment] and shows the result in PrintAreaDiv. Exceptions are
    ''' logged and leave the print area unset.
    ''' </summary>
    Private Sub LoadEyeExaminSummary(Optional Mode As String = "")
        Dim dtDB As DataTable
        Dim objPt As New InsuranceBLL
        Dim objpat As New PatientBLL
        Dim obj As New HospitalBLL
        Dim dtTrtHead As New DataTable
        Dim dtHead As DataTable
        Dim sHead As String = ""
        Dim bllDoc As DoctorBLL
        Dim bllDocTreat As PatientBLL
        Dim sPath As String
        Dim dtDoc As DataTable
        Dim dtdocTret As DataTable
        Dim Objhos As HospitalBLL

        Dim objSetting As SettingsBLL
        Dim dtClinic As DataTable
        Dim objSetRtf As SettingsDto
        Dim sDriveLetter As String
        Dim ObjConsult As OpConsultBLL
        Dim ObjConsutDto As OpConsultDto
        Dim strContents As String = ""
        Dim strtreatment As String = ""
        Dim Status As String
        Dim DateVisit As String = ""
        Dim Versionparameter As String = ""
        Dim strSearch As String = ""
        Dim filename As String = ""

        Dim Docid As String
        dtHead = New DataTable
        bllDoc = New DoctorBLL
        objSetting = New SettingsBLL
        Dim fv As New GenFunction

        Try
            Dim Sr As StreamReader
            'Get Path of the file
            spTitle.InnerText = ""
            sPath = Server.MapPath("~") & "\html\"
            Dim File1 As FileInfo
            File1 = New FileInfo(sPath & "EyeExaminSummary" & ".html")
            Sr = File1.OpenText()
            ' As in Spectacleprescription, the template is HTML-decoded once, before any
            ' replacement.
            strContents = Server.HtmlDecode(Sr.ReadToEnd())
            Sr.Close()
            ' Both scripts run on page load: divPeriod is hidden, and every br inside divDashboard
            ' is removed.
            RunScript("$('#divPeriod').hide();", True)
            RunScript("$('#divDashboard').find('br').remove();", True)
            ' Only the patient number is used for the lookup; the other filters are passed empty.
            dtDB = objpat.GetPatientById(Request("Pt_No"), "", "", "", "")
            ObjConsult = New OpConsultBLL
            ObjConsutDto = New OpConsultDto
            ' The doctor is selected with a filter string built from DoCode. "" & turns a missing
            ' value into an empty string, and each single quote is doubled so it stays inside the
            ' SQL literal; for example, A'B becomes A''B.
            dtdocTret = bllDoc.GetDatatable("A.DO_CODE = '" & ("" & Request("DoCode")).Replace("'", "''") & "'", "", "", "")
            ' If the patient is not found, the demographic and doctor tokens stay in the template,
            ' but the treatment section below is still filled.
            If dtDB.Rows.Count > 0 Then
                fv.HospitalInformation(strContents, "")

                ' Request("er") is compared with the number 1, so "1" selects the emergency title
                ' and a missing value counts as not emergency. A non-numeric value fails the
                ' conversion and ends in the Catch.
                If Request("er") = 1 Then
                    strContents = strContents.Replace("[Patient Treatment Summary]", "Emergency Record")
                Else
                    strContents = strContents.Replace("[Patient Treatment Summary]", "Patient Treatment Summary")
                End If

                strContents = strContents.Replace("[PatientID]", dtDB.Rows(0)("PT_NO"))
                strContents = strContents.Replace("[PatientName]", StrConv(dtDB.Rows(0)("PTC_PTNAME"), VbStrConv.ProperCase))

                ' The two address lines are joined with a comma only when both are non-null.
                ' Otherwise their ToString values, with DBNull giving "", are run together, so a
                ' single present line prints alone without a comma.
                If Not (IsDBNull(dtDB.Rows(0)("PTC_LOADD1"))) And Not (IsDBNull(dtDB.Rows(0)("PTC_LOADD2"))) Then
                    strContents = strContents.Replace("[Address1]", dtDB.Rows(0)("PTC_LOADD1").ToString() + ("," + dtDB.Rows(0)("PTC_LOADD2").ToString()))
                Else
                    strContents = strContents.Replace("[Address1]", dtDB.Rows(0)("PTC_LOADD1").ToString() + dtDB.Rows(0)("PTC_LOADD2").ToString())
                End If
                If Not (IsDBNull(dtDB.Rows(0)("PTC_LOADD3"))) And Not (IsDBNull(dtDB.Rows(0)("PTC_LOADD4"))) Then
                    strContents = strContents.Replace("[Address2]", dtDB.Rows(0)("PTC_LOADD3").ToString() & "," & dtDB.Rows(0)("PTC_LOADD4").ToString())
                Else
                    strContents = strContents.Replace("[Address2]", dtDB.Rows(0)("PTC_LOADD3").ToString() + dtDB.Rows(0)("PTC_LOADD4").ToString())
                End If
                strContents = strContents.Replace("[Sex]", GetGender(dtDB.Rows(0)("PTC_SEX")))
                ' PtAge is inserted as supplied, with no unit added.
                strContents = strContents.Replace("[Age]", dtDB.Rows(0)("PtAge"))
                If (IsDBNull(dtDB.Rows(0)("PTD_DOB"))) Then
                    strContents = strContents.Replace("[DOB]", "")
                Else
                    ' Date of birth, and the registration date below, use dd/MM/yyyy in the
                    ' invariant culture, so the separators stay fixed regardless of server
                    ' settings.
                    strContents = strContents.Replace("[DOB]", CDate(dtDB.Rows(0)("PTD_DOB")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                End If

                ' The visit date comes straight from the request and is HTML-encoded; a missing or
                ' blank value prints nothing.
                If ("" & Request("VisitDate")).Trim.Length > 0 Then
                    strContents = strContents.Replace("[DoVisit]", Server.HtmlEncode(Request("VisitDate")))
                Else
                    strContents = strContents.Replace("[DoVisit]", "")
                End If
                strContents = strContents.Replace("[Home]", dtDB.Rows(0)("PTC_LOPHONE").ToString())
                strContents = strContents.Replace("[Work]", dtDB.Rows(0)("PT_NO"))
                strContents = strContents.Replace("[Email]", dtDB.Rows(0)("PTC_EMAIL").ToString())
                strContents = strContents.Replace("[Mobile]", dtDB.Rows(0)("PTC_MOBILE").ToString())

                ' The first doctor row is read without a row count check. When DoCode matches no
                ' doctor, indexing the empty table throws, and the Catch leaves the print area
                ' unset.
                strContents = strContents.Replace("[DoctorName]", dtdocTret.Rows(0)("SalutAlias").ToString() & " " &
                    dtdocTret.Rows(0)("DocName").ToString())
                strContents = strContents.Replace("[DSALU]", dtdocTret.Rows(0)("SalutAlias").ToString())
                strContents = strContents.Replace("[MEDICALOFFICER]", dtdocTret.Rows(0)("DocName").ToString())
                strContents = strContents.Replace("[DEPARTMENT]", dtdocTret.Rows(0)("DocSpeciality").ToString())
                ' An empty default label from the doctor's settings falls back to "Doctor".
                Dim strDocLabel As String = objSetting.GetDoctorSettings(dtdocTret.Rows(0)("DoCode")).DefaultDocLabel
                If strDocLabel.Length <= 0 Then strDocLabel = "Doctor"

                strContents = strContents.Replace("[Doctor Label]", strDocLabel)
                strContents = strContents.Replace("[DocQualification]", dtdocTret.Rows(0)("DocQualification").ToString())
                strContents = strContents.Replace("[Speciality]", dtdocTret.Rows(0)("DocSpeciality").ToString())

                ' These demographic columns go through ToString, so a DBNull prints as an empty
                ' string.
                strContents = strContents.Replace("[SourceOfInromation]", dtDB.Rows(0)("SOURCEOFINFORMATION").ToString())
                strContents = strContents.Replace("[Nationality]", dtDB.Rows(0)("PTC_NATIONALITY").ToString())
                strContents = strContents.Replace("[Religion]", dtDB.Rows(0)("RELIGION").ToString())
                strContents = strContents.Replace("[Region]", dtDB.Rows(0)("REGION").ToString())
                strContents = strContents.Replace("[Occupation]", dtDB.Rows(0)("OCCUPATION").ToString())
                strContents = strContents.Replace("[MStatus]", dtDB.Rows(0)("MARRITALSTATUS").ToString())
                strContents = strContents.Replace("[NextKin]", dtDB.Rows(0)("NEXTOFKIN").ToString())
                strContents = strContents.Replace("[Relation]", dtDB.Rows(0)("KINRELATION").ToString())

                strContents = strContents.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))

                If IsDBNull(dtDB.Rows(0)("PTD_DATE")) Then
                    Status = ""
                Else
                    Status = CDate(dtDB.Rows(0)("PTD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                End If
                strContents = strContents.Replace("[RegDate]", Status)
                ' Unlike in Spectacleprescription, [UserName] here is the logged-in user from the
                ' session, proper-cased.
                strContents = strContents.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))
            End If

            Dim html As New StringWriter
            Dim txtWriter As New HtmlTextWriter(html)
            Dim squery, dateArr, DiagBtn, fcpt As String
            squery = "" : DiagBtn = "" : fcpt = ""


            ' This runs outside the patient check, so the treatment section is built even when the
            ' patient lookup found nothing. EyeExaminSummary asks for eye code 0.
            strtreatment = EyeExaminSummary(Request("Pt_No"), Request("DoCode"), Request("VisitNo"))
            strContents = strContents.Replace("[Treatment]", strtreatment)

            ' This line is reached only when every step above succeeded.
            PrintAreaDiv.InnerHtml = strContents


        Catch ex As Exception
            Dim fvLog As New GenFunction
            ' Uses the same log format as Spectacleprescription; the user sees no error, and the
            ' print area is not filled.
            fvLog.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
