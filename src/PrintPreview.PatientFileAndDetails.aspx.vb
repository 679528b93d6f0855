#Region "Imports"

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration

#End Region

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "Fields"

#End Region

#Region "LoadDoctorPatientFile"

    ''' <summary>
    ''' Loads the doctor's patient file for printing.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadPatientFile()
        ' The consultation lookup runs before the Try, so a failure here propagates to the caller
        ' instead of being logged below.
        Dim objOpConsultBLL As New OpConsultBLL
        Dim objOpConsulationDto As New OpConsultDto
        Dim objgen As New GenFunction
        objOpConsulationDto = objOpConsultBLL.GetOpConsultation(Request("VisitNo"), Request("PT_NO"), Request("DOCODE"), "N")
        Dim DtConsultation As New DataTable
        Dim FileData As String = ""
        Dim sbl As New System.Text.StringBuilder
        sbl.Append("")
        Try
            ' Saving error information in log file

            spTitle.InnerText = "Patient Files"

            Dim Path As String = Server.MapPath("~") & "\" & "html\"
            Dim objReader As StreamReader
            Dim oFile As New System.IO.FileInfo(Path & "PatientFile.html")
            ' PatientFile.html is read from the site's html folder and HTML-decoded before any
            ' placeholder is replaced.
            objReader = oFile.OpenText()
            FileData = Server.HtmlDecode(objReader.ReadToEnd())
            objReader.Close()
            objgen.HospitalInformation(FileData, "")
            ' PatientDetails runs first and also resolves the doctor placeholders whenever DoCode
            ' is given. Its salutation-prefixed doctor name is therefore the one that appears, and
            ' the replacements in the next block find nothing left to change.
            PatientDetails(FileData)
            Dim tw As New System.IO.StringWriter
            Dim hwc As New System.Web.UI.HtmlTextWriter(tw)
            Dim objPatientFileBLL As New PatientFileBLL
            Dim Imageoder As Integer = 0
            Dim objPhyfile As New PhyFileBLL
            Dim objHospitalSetDto As New HospitalSettingsDto
            Dim objSettingBll As New SettingsBLL
            Dim objDoctorDto As New DoctorDto
            Dim objDoctorBLL As New DoctorBLL
            Dim objCriteria As New Criteria
            Dim objEMRItemBLL As New EMRItemBLL

            If Not Request("DoCode") = "" Then
                objCriteria.Add("DoCode", "=", Request("DoCode"), "")
                ' Retrieve(...)(0) takes the first matching doctor. When no doctor matches, the
                ' index throws and the method ends in the Catch.
                objDoctorDto = objDoctorBLL.Retrieve(objCriteria)(0)
                FileData = FileData.Replace("[DoctorName]", HtmlText(objDoctorDto.DocName.ToString))
                FileData = FileData.Replace("[DocQualification]", HtmlText(objDoctorDto.DocQualification.ToString))
                FileData = FileData.Replace("[Speciality]", HtmlText(objDoctorDto.Speciality.ToString))
            End If

            ' imgCode holds file ids separated by hyphens, so "12-15" gives {"12","15"}. The
            ' request must include imgCode, because splitting Nothing throws.
            Dim ImageWeb() = Request("imgCode").Split("-")
            Dim FTPFolderPath, FolderPath As String
            FTPFolderPath = ConfigurationManager.AppSettings("PatientFileFolder")
            ' Setting file path for accepting web camera images for Windows PCs.
            If IsNothing(FTPFolderPath) Then
                FTPFolderPath = "PatientDocs/"
            ElseIf String.IsNullOrEmpty(FTPFolderPath) Then
                FTPFolderPath = ""
            Else
                FTPFolderPath = FTPFolderPath + "/"
            End If
            ' FolderPath is the prefix, the patient number, then the folder name that
            ' GetPhyFolderName returns for physlno, for example Docs/P1/<folder>.
            FolderPath = FTPFolderPath & Request("PT_NO") & "/" & objPhyfile.GetPhyFolderName(Request("physlno"), "Y")

            objHospitalSetDto = objSettingBll.GetHospitalSettings()


            ' The same PT_NO is trimmed here, but it is used untrimmed in FolderPath above.
            DtConsultation = objPatientFileBLL.Loadfile(Request("PT_NO").Trim, Request("physlno"))

            '' Image alignment in print preview for two columns
            '' Added id for image div that id = 'imgFile'
            If DtConsultation.Rows.Count > 0 Then
                sbl.AppendLine("        <div id='DivFileList' style='width:100%;'>")
                Dim maxwidth As String = "100%"
                ' Setting nRows=2 narrows each floated image block to 45%, so two fit side by
                ' side. Any other value keeps one block per line at 100%.
                If Request("nRows") = "2" Then
                    maxwidth = "45%"
                End If

                ' Each file row is tested against every requested id through Val. Output order
                ' follows the file rows, not the order of ids in imgCode, and an id listed twice
                ' renders its file twice.
                For Each Itemimage As DataRow In DtConsultation.Select()
                    For Each Item1 In ImageWeb
                        If Itemimage("PFILEID") = Val(Item1) Then
                            sbl.AppendLine(" <div id='imgFile' style='float:left;page-break-inside:avoid;margin-left:10px;width:" + maxwidth + ";text-align:center;border: none;' >")
                            ' The image source is WebImagePath/FolderPath/FTPFILENAME, and the
                            ' max-width and max-height caps keep large scans within the printed
                            ' page.
                            sbl.AppendLine(" <input  style='margin-left:10px;max-width:595px;max-height:542px;' type='image' src='" + HtmlText(objHospitalSetDto.WebImagePath + "/" + FolderPath + "/" & Itemimage("FTPFILENAME")) & "' id='' />")
                            sbl.AppendLine("<div style='text-align:center;white-space: normal;'><br /><b>" & HtmlText(Itemimage("DESCRIPTION")) & " </b>")
                            If Not IsDBNull(Itemimage("DOCDATE")) Then
                                ' The document date is printed as dd/MM/yyyy only when DOCDATE is
                                ' not null.
                                sbl.AppendLine("<br /><b>Document Date:" + objgen.GetDateString(CDate(Itemimage("DOCDATE")), "dd/MM/yyyy") + "</b>")
                            End If
                            sbl.AppendLine("</div></div>")

                        End If
                    Next
                    ' Imageoder counts every file row examined, whether or not any image was
                    ' rendered for it.
                    Imageoder = Imageoder + 1
                Next
                If Imageoder = 0 Then
                End If
                sbl.AppendLine("    </div>")
            End If
            ' When no file rows come back, [Details] becomes an empty string instead of an empty
            ' list container.
            FileData = FileData.Replace("[Details]", sbl.ToString)


            ' Complaints and diagnosis are both keyed by the consultation's OpnKey, so they come
            ' from the consultation loaded before the Try.
            FileData = FileData.Replace("[Complaints]", LoadComplaints(objOpConsulationDto.OpnKey))
            FileData = FileData.Replace("[Diagnosis]", LoadDiagnosis(objOpConsulationDto.OpnKey))

            '' Get treatment plan and doctor recommendation
            DtConsultation = objEMRItemBLL.LoadCompExam(CDbl(Val(objOpConsulationDto.OpnKey)), "8", "", "", "", "", 0)

            Dim StrTreatlemt As String = ""
            Dim StrRecommend As String = ""
            For Each drow As DataRow In DtConsultation.Rows
                If Not IsDBNull(drow("DESCRIPTION")) Then
                    ' Descriptions are matched after trimming and upper-casing both sides, so
                    ' "treatment plan " also matches. When several rows match, the last one wins
                    ' because each match overwrites the string.
                    If drow("DESCRIPTION").ToString.ToUpper.Trim = "Treatment Plan".ToUpper.Trim Then
                        StrTreatlemt = "<div style='padding-left:10px;'><div class='PrintSubTitle'>Treatment Plan </div><br /><div style='color:#090808'>" & HtmlText(drow("REMARKS")) & "</div></div>"
                    End If
                    If drow("DESCRIPTION").ToString.ToUpper.Trim = "Doctor Recommendation".ToUpper.Trim Then
                        StrRecommend = "<div style='padding-left:10px;'><div class='PrintSubTitle'>Doctor Recommendation </div>" & HtmlText(drow("REMARKS")) & "</div>"
                    End If
                End If
            Next
            ' When no row matches, these placeholders are cleared to empty strings rather than
            ' left in the output.
            FileData = FileData.Replace("[TreatmentPlan]", StrTreatlemt)
            FileData = FileData.Replace("[DoctorRecommendation]", StrRecommend)

            PrintAreaDiv.InnerHtml = FileData

        Catch ex As Exception
            Dim objGenFunction As New GenFunction
            ' Saving error information in log file
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")


        End Try
    End Sub

    ''' <summary>
    ''' Fills the patient and doctor placeholders of _FileData in place. A registered patient is
    ''' used when PT_NO is present; otherwise the appointment named by AppSerial and AppLhCode is
    ''' used. The doctor comes from DoCode, or else from the doctor code on that record. The
    ''' function also sets hdnPatEmail or ViewState("PatientNo") along the way, and it ends by
    ''' returning True.
    ''' </summary>
    Private Function PatientDetails(ByRef _FileData As String) As Boolean
        Dim HospitalBLL As New PatientBLL
        Dim TblSource As New DataTable
        Dim TblAppointment As New DataTable
        Dim TblGetPatientInfoFromVisit As DataTable
        Dim objCriteria As New Cylaza.Sysatro.CAS.Core.Criteria
        Dim objDoctorDto As New DoctorDto
        Dim objDoctorBLL As New DoctorBLL
        Dim objAppointmentBLL As New AppointmentBLL

        Dim DocCode As String = ""
        Dim tblTitle As DataTable
        '' Print preview file component
        Dim PrintDate As String

        If Len(Request("PT_NO")) > 0 Then
            TblSource = HospitalBLL.GetPatientById(Request("PT_NO"), "", "", "", "")
            If TblSource.Rows.Count > 0 Then
                _FileData = _FileData.Replace("[PatientID]", HtmlText(TblSource.Rows(0)("PT_NO")))
                _FileData = _FileData.Replace("[PatientName]", HtmlText(StrConv(TblSource.Rows(0)("PTC_PTNAME"), VbStrConv.ProperCase)))
                ' The comma is added only when both address lines are non-null. If either is null,
                ' its ToString is empty and the other prints alone, so "A" and "B" give "A,B"
                ' while "A" and null give "A".
                If Not IsDBNull(TblSource.Rows(0)("PTC_LOADD1")) And Not IsDBNull(TblSource.Rows(0)("PTC_LOADD2")) Then
                    _FileData = _FileData.Replace("[Address1]", HtmlText(TblSource.Rows(0)("PTC_LOADD1").ToString() + "," + TblSource.Rows(0)("PTC_LOADD2").ToString()))
                Else
                    _FileData = _FileData.Replace("[Address1]", HtmlText(TblSource.Rows(0)("PTC_LOADD1").ToString() + TblSource.Rows(0)("PTC_LOADD2").ToString()))
                End If

                If Not IsDBNull(TblSource.Rows(0)("PTC_LOADD3")) And Not IsDBNull(TblSource.Rows(0)("PTC_LOADD4")) Then
                    _FileData = _FileData.Replace("[Address2]", HtmlText(TblSource.Rows(0)("PTC_LOADD3").ToString() + "," + TblSource.Rows(0)("PTC_LOADD4").ToString()))
                Else
                    _FileData = _FileData.Replace("[Address2]", HtmlText(TblSource.Rows(0)("PTC_LOADD3").ToString() + TblSource.Rows(0)("PTC_LOADD4").ToString()))

                End If
                Dim GenderName As String = GetGender(TblSource.Rows(0)("PTC_SEX"))
                _FileData = _FileData.Replace("[Sex]", GenderName)
                _FileData = _FileData.Replace("[Age]", HtmlText(TblSource.Rows(0)("PtAge").ToString()))
                If IsDBNull(TblSource.Rows(0)("PTD_DOB")) Then
                    PrintDate = ""

                Else
                    PrintDate = CDate(TblSource.Rows(0)("PTD_DOB")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

                End If
                _FileData = _FileData.Replace("[DOB]", PrintDate)
                _FileData = _FileData.Replace("[Home]", HtmlText(TblSource.Rows(0)("PTC_LOPHONE").ToString()))
                _FileData = _FileData.Replace("[Work]", HtmlText(TblSource.Rows(0)("PT_NO")))
                _FileData = _FileData.Replace("[Email]", HtmlText(TblSource.Rows(0)("PTC_EMAIL").ToString()))
                ' The patient e-mail is also copied into the hidden field hdnPatEmail, outside the
                ' template.
                hdnPatEmail.Value = TblSource.Rows(0)("PTC_EMAIL").ToString()
                _FileData = _FileData.Replace("[Mobile]", HtmlText(TblSource.Rows(0)("PTC_MOBILE").ToString()))
                _FileData = _FileData.Replace("[Occupation]", HtmlText(TblSource.Rows(0)("Occupation").ToString()))
                _FileData = _FileData.Replace("[MStatus]", HtmlText(TblSource.Rows(0)("MarritalStatus").ToString()))
                _FileData = _FileData.Replace("[Religion]", HtmlText(TblSource.Rows(0)("Religion").ToString()))
                _FileData = _FileData.Replace("[Nationality]", HtmlText(TblSource.Rows(0)("PTC_Nationality").ToString()))
                _FileData = _FileData.Replace("[NextKin]", HtmlText(TblSource.Rows(0)("NextOfKin").ToString()))

                ' ", " is placed before the relation only when both next of kin and relation have
                ' text, so kin "R" and relation "Father" read "R, Father".
                If Not TblSource.Rows(0)("NextOfKin").ToString = "" And Not TblSource.Rows(0)("KinRelation").ToString() = "" Then
                    _FileData = _FileData.Replace("[Relation]", ", " + HtmlText(TblSource.Rows(0)("KinRelation").ToString))
                Else
                    _FileData = _FileData.Replace("[Relation]", HtmlText(TblSource.Rows(0)("KinRelation").ToString))
                End If

                _FileData = _FileData.Replace("[SourceOfInromation]", HtmlText(TblSource.Rows(0)("SourceOfInformation").ToString()))
                _FileData = _FileData.Replace("[RegDate]", If(IsDBNull(TblSource.Rows(0)("PTD_DATE")), "", CDate(TblSource.Rows(0)("PTD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)))

                _FileData = _FileData.Replace("[Age]", "")

                If IsDBNull(TblSource.Rows(0)("PTD_DOB")) Then
                    PrintDate = ""

                Else
                    PrintDate = CDate(TblSource.Rows(0)("PTD_DOB")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

                End If
                _FileData = _FileData.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))

                _FileData = _FileData.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))



                _FileData = _FileData.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))

                _FileData = _FileData.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))

                ' The record's doctor code is kept for the doctor lookup below, which uses it only
                ' when the request carries no DoCode.
                DocCode = IIf(IsDBNull(TblSource.Rows(0)("DO_CODE")), "", TblSource.Rows(0)("DO_CODE"))


                ' A null referral doctor or hospital prints as a single space.
                _FileData = _FileData.Replace("[refdoctor]", HtmlText(If(IsDBNull(TblSource.Rows(0)("RefDoctor")), " ", TblSource.Rows(0)("RefDoctor"))))
                _FileData = _FileData.Replace("[refhospital]", HtmlText(If(IsDBNull(TblSource.Rows(0)("RefFrom")), " ", TblSource.Rows(0)("RefFrom"))))


            End If
        Else
            objCriteria.Clear()
            ' The first lookup fetches the appointment row whose IS_DESC later fills the
            ' source-of-information field.
            objCriteria.Add("ApBk_SLNO", "=", Request("AppSerial"), "And")
            objCriteria.Add("ApBk_LocalHospitalCode", "=", Request("AppLhCode"), "")
            tblTitle = objAppointmentBLL.RetrieveAsDt(objCriteria)
            ' The criteria object is cleared here so that the doctor lookup at the end starts
            ' empty.
            objCriteria.Clear()
            ' CType needs a numeric AppSerial. Any other value throws, and this function has no
            ' handler, so the exception goes to the caller.
            TblAppointment = objAppointmentBLL.GetAppointmentInfo(CType(Request("AppSerial"), Long), Request("AppLhCode"), Request("Schedule"), "S")
            TblGetPatientInfoFromVisit = New DataTable
            TblGetPatientInfoFromVisit = objAppointmentBLL.GetPatientInfoFromVisit(Request("AppSerial"), Request("AppLhCode"))
            ' When no appointment row is found, none of the appointment placeholders are replaced.
            If TblAppointment.Rows.Count > 0 Then
                _FileData = _FileData.Replace("[PatientID]", " ")
                _FileData = _FileData.Replace("[PatientName]", HtmlText(StrConv(TblAppointment.Rows(0)("ApBk_PtName"), VbStrConv.ProperCase)))
                If Not IsDBNull(TblAppointment.Rows(0)("ApBk_PtAddress")) Then
                    _FileData = _FileData.Replace("[Address1]", HtmlText(TblAppointment.Rows(0)("ApBk_PtAddress").ToString
                                                  ))
                    _FileData = _FileData.Replace("[Address2]", "")
                Else
                    _FileData = _FileData.Replace("[Address1]", "")
                    _FileData = _FileData.Replace("[Address2]", "")
                End If

                ' Sex, age, DOB and registration date are taken from the visit record when one
                ' exists. Otherwise they fall back to the appointment's Sex and Dob columns, with
                ' blank age and a single-space registration date.
                If Not IsNothing(TblGetPatientInfoFromVisit) Then
                    If TblGetPatientInfoFromVisit.Rows.Count > 0 Then
                        ' The visit's patient number is kept in ViewState under PatientNo for
                        ' later postbacks.
                        ViewState("PatientNo") = TblGetPatientInfoFromVisit.Rows(0)("PT_NO")
                        _FileData = _FileData.Replace("[Sex]", GetGender(TblGetPatientInfoFromVisit.Rows(0)("PTC_SEX")))
                        _FileData = _FileData.Replace("[Age]", HtmlText(If(Not IsDBNull(TblGetPatientInfoFromVisit.Rows(0)("AGE")), TblGetPatientInfoFromVisit.Rows(0)("AGE"), " ")))

                        If IsDBNull(TblGetPatientInfoFromVisit.Rows(0)("PTD_DOB")) Then
                            PrintDate = ""

                        Else
                            PrintDate = CDate(TblGetPatientInfoFromVisit.Rows(0)("PTD_DOB")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

                        End If
                        _FileData = _FileData.Replace("[DOB]", PrintDate)
                        _FileData = _FileData.Replace("[RegDate]", New GenFunction().GetDateString(TblGetPatientInfoFromVisit.Rows(0)("PTD_DATE"), "dd/MM/yyyy"))
                    Else

                        _FileData = _FileData.Replace("[Sex]", GetGender(TblAppointment.Rows(0)("Sex")))
                        _FileData = _FileData.Replace("[Age]", "")

                        If IsDBNull(TblAppointment.Rows(0)("Dob")) Then
                            PrintDate = ""

                        Else
                            PrintDate = CDate(TblAppointment.Rows(0)("Dob")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

                        End If
                        _FileData = _FileData.Replace("[DOB]", PrintDate)
                        _FileData = _FileData.Replace("[RegDate]", " ")
                    End If
                End If

                _FileData = _FileData.Replace("[Home]", HtmlText(TblAppointment.Rows(0)("ApBk_PtPhone").ToString))
                _FileData = _FileData.Replace("[Work]", "")

                _FileData = _FileData.Replace("[Email]", HtmlText(If(IsDBNull(TblAppointment.Rows(0)("ApBk_PtEmail")), "", TblAppointment.Rows(0)("ApBk_PtEmail").ToString)))
                _FileData = _FileData.Replace("[Mobile]", HtmlText(If(IsDBNull(TblAppointment.Rows(0)("ApBk_PtMobile")), "", TblAppointment.Rows(0)("ApBk_PtMobile"))))
                _FileData = _FileData.Replace("[Occupation]", "")
                _FileData = _FileData.Replace("[MStatus]", "")
                _FileData = _FileData.Replace("[Religion]", "")
                _FileData = _FileData.Replace("[Nationality]", "")
                _FileData = _FileData.Replace("[NextKin]", "")
                _FileData = _FileData.Replace("[Relation]", " ")

                If Not IsNothing(tblTitle) Then
                    If tblTitle.Rows.Count > 0 Then
                        ' Source of information comes from the first appointment record's IS_DESC.
                        ' A single space is written when that record or the value is missing.
                        If Not IsDBNull(tblTitle.Rows(0)("IS_DESC")) Then
                            _FileData = _FileData.Replace("[SourceOfInromation]", HtmlText(tblTitle.Rows(0)("IS_DESC")))
                        Else
                            _FileData = _FileData.Replace("[SourceOfInromation]", " ")
                        End If
                    Else
                        _FileData = _FileData.Replace("[SourceOfInromation]", " ")
                    End If
                Else
                    _FileData = _FileData.Replace("[SourceOfInromation]", " ")
                End If


                _FileData = _FileData.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))

                _FileData = _FileData.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))

                ' The appointment's doctor code is kept for the same fallback doctor lookup as in
                ' the patient path.
                DocCode = IIf(IsDBNull(TblAppointment.Rows(0)("ApBk_DoctorCode")), "", TblAppointment.Rows(0)("ApBk_DoctorCode"))
                _FileData = _FileData.Replace("[Hospital Name]", HtmlText(TblAppointment.Rows(0)("LocalHosiptal")))
                _FileData = _FileData.Replace("[HospitalAddress]", "")


                _FileData = _FileData.Replace("[refdoctor]", "")
                _FileData = _FileData.Replace("[refhospital]", "")
            End If

        End If

        ' The doctor is resolved from the request DoCode first, then from the record's doctor
        ' code. When neither exists, the doctor label is hidden through script and the
        ' placeholders are blanked.
        If Len(Request("DoCode")) > 0 Then
            objCriteria.Add("DoCode", "=", Request("DoCode"), "")

            objDoctorDto = objDoctorBLL.Retrieve(objCriteria)(0)
            ' Dots are removed from the salutation and a single dot is added back, so salutation
            ' "Dr." and name "X" give "Dr.X".
            _FileData = _FileData.Replace("[DoctorName]", HtmlText(objDoctorDto.Salutation.Replace(".", "") + "." + objDoctorDto.DocName.ToString))
            _FileData = _FileData.Replace("[DocQualification]", HtmlText(objDoctorDto.DocQualification.ToString))
            _FileData = _FileData.Replace("[Speciality]", HtmlText(objDoctorDto.Speciality.ToString))
            _FileData = _FileData.Replace("[Department]", "Department of " & HtmlText(StrConv(objDoctorDto.DepartmentName.ToString, VbStrConv.ProperCase)))
            ' [DoCode] is replaced only in this branch, so it stays in the output when the doctor
            ' comes from the record's code or when there is none.
            _FileData = _FileData.Replace("[DoCode]", HtmlText(Request("DoCode")))
        ElseIf Len(DocCode) > 0 Then
            objCriteria.Add("DoCode", "=", DocCode, "")
            ' As above, the first matching doctor is taken, and no match throws an exception that
            ' reaches the caller.
            objDoctorDto = objDoctorBLL.Retrieve(objCriteria)(0)
            _FileData = _FileData.Replace("[DoctorName]", HtmlText(objDoctorDto.Salutation.Replace(".", "") + "." + objDoctorDto.DocName.ToString))
            _FileData = _FileData.Replace("[DocQualification]", HtmlText(objDoctorDto.DocQualification.ToString))
            _FileData = _FileData.Replace("[Speciality]", HtmlText(objDoctorDto.Speciality.ToString))
            _FileData = _FileData.Replace("[Department]", "Department of " & HtmlText(StrConv(objDoctorDto.DepartmentName.ToString, VbStrConv.ProperCase)))
        Else
            Dim objGenFunc As New GenFunction
            objGenFunc.RunScript(Me, "$('#hideAbleDRLbl').hide()", True)
            _FileData = _FileData.Replace("[DoctorName]", "")
            _FileData = _FileData.Replace("[DocQualification]", "")
            _FileData = _FileData.Replace("[Speciality]", "")
            _FileData = _FileData.Replace("[Department]", "")

        End If

        PatientDetails = True
    End Function

#End Region

#Region "VerifyRenderingInServerForm"

    ''' <summary>
    ''' An empty override of the Page check stops ASP.NET from throwing when a server control is
    ''' rendered outside a server form, such as into an HtmlTextWriter.
    ''' </summary>
    Public Overloads Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)

    End Sub

#End Region

#Region "CreateBoundField"


    ''' <summary>
    ''' Name			: CreateBoundField
    ''' Arguments       : strData as string,strHeader as string, strFormat as string, Align as webcontrols.horizonalalign
    ''' boolvisible as boolean
    ''' Returns         : Objects of boundfield
    ''' Description     : Generate dynamic grid view
    ''' </summary>
    ''' <remarks>  Calling Procedures: CreateGrid
    '''            </remarks>
    Private Function CreateBoundField(ByVal strData As String, _
             ByVal strHeader As String, _
             ByVal strFormat As String, _
              ByVal Align As System.Web.UI.WebControls.HorizontalAlign, _
              ByVal boolVisible As Boolean) As BoundField

        ' The result is returned through the function-name variable. Header and item cells share
        ' the given alignment, and strFormat is used as the field's format string, for example
        ' "{0:dd/MM/yyyy}".
        CreateBoundField = New BoundField
        CreateBoundField.DataField = strData
        CreateBoundField.HeaderText = strHeader
        CreateBoundField.DataFormatString = strFormat
        CreateBoundField.ItemStyle.HorizontalAlign = Align
        CreateBoundField.HeaderStyle.HorizontalAlign = Align
        CreateBoundField.Visible = boolVisible
    End Function
#End Region

End Class
