' Builds the printable HTML for a print-preview page: radiology results, the accident register cum
' wound certificate (in two layouts) and the police intimation form. Each routine reads an HTML
' template from the site's html folder and HTML-decodes it. It passes the text to
' GenFunction.HospitalInformation, replaces bracketed tokens such as [PTNAME] with record values,
' and assigns the result to PrintAreaDiv. Request values (PT_NO, DoCode, VisitDate, Page, type,
' ArSlno) and session values (UserName, hoCode) choose what is loaded and how it is labelled. Most
' record text goes through HttpUtility.HtmlEncode, while fixed labels, formatted dates and
' generated markup are inserted as they are. An exception is written to the log with the method
' name and raw URL, and PrintAreaDiv is then left as it was, because it is only assigned at the
' end.
Imports Cylaza.Mediware.PdfGenerator
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Web.UI

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "Radiology"
    ''' <summary>
    ''' Fills RadiologyPrint.html with patient, doctor and visit details from the request, then
    ''' appends the radiology results markup when Page is RADIOLOGY. Patient tokens are only
    ''' replaced when the patient lookup returns a row. When it does not, those tokens stay in the
    ''' output as literal text, while [Details], [Treatment] and [Lab] are still replaced.
    ''' </summary>
    Private Sub LoadRadiologyPrint()
        Dim objPatient As New PatientBLL
        Dim hospital As New HospitalBLL
        Dim dtPatient As New DataTable
        Dim strhtmlcontent As String = ""

        Try

            ' Blanks the title span, so the only heading on the preview is the one in the
            ' template.
            spTitle.InnerText = ""
            ' Server.MapPath("~") gives the physical application root, so templates are read from
            ' its html subfolder whatever the request URL is.
            Dim strpath As String = Server.MapPath("~") + "\html\"
            Dim objFile As New System.IO.FileInfo(strpath & "RadiologyPrint.html")
            Dim sr As StreamReader = objFile.OpenText()
            Dim mystring As String = sr.ReadToEnd()
            ' The whole template is decoded before any substitution. Values inserted later are
            ' therefore not decoded again, and the entity encoding added by HtmlEncode survives
            ' into the page.
            strhtmlcontent = Server.HtmlDecode(mystring)
            sr.Close()

            ' Only the patient number is used for the lookup; the other four filters are passed as
            ' empty strings.
            dtPatient = objPatient.GetPatientById(Request("PT_NO"), "", "", "", "")
            Dim objGenFunction As New GenFunction
            Dim objDoc As New DoctorBLL
            Dim dtDoc As New DataTable
            ' Doubling single quotes keeps the doctor code inside the quoted literal of the
            ' criteria text, so a code such as A'B becomes A''B.
            Dim strCriteriaDoc As String = "A.DO_CODE = '" & Replace(Request("DoCode"), "'", "''") & "'"
            dtDoc = objDoc.GetDatatable(strCriteriaDoc, "", "", "")

            ' Only the first returned row is read, both here and in the doctor table below.
            If dtPatient.Rows.Count > 0 Then
                Dim dob As String
                ' The template string is handed to HospitalInformation with an empty second
                ' argument. Its return value is not used, so any hospital details can only reach
                ' the template through the argument itself.
                objGenFunction.HospitalInformation(strhtmlcontent, "")
                strhtmlcontent = strhtmlcontent.Replace("[PatientID]", HttpUtility.HtmlEncode(CStr(dtPatient.Rows(0)("PT_NO"))))
                ' Proper-casing changes a stored name such as ABC DEF into Abc Def before it is
                ' encoded.
                strhtmlcontent = strhtmlcontent.Replace("[PatientName]", HttpUtility.HtmlEncode(StrConv(dtPatient.Rows(0)("PTC_PTNAME"), vbProperCase)))
                ' The sex column is mapped through GetGender, and the result is inserted without
                ' HTML encoding.
                strhtmlcontent = strhtmlcontent.Replace("[Sex]", GetGender(dtPatient.Rows(0)("PTC_SEX")))

                strhtmlcontent = strhtmlcontent.Replace("[Age]", HttpUtility.HtmlEncode(dtPatient.Rows(0)("PtAge").ToString()))

                ' The null check must come first, because converting a DBNull to DateTime throws.
                ' A missing birth date prints as blank.
                If IsDBNull(dtPatient.Rows(0)("PTD_DOB")) Then
                    strhtmlcontent = strhtmlcontent.Replace("[DOB]", "")
                Else
                    ' The invariant culture keeps the dd/MM/yyyy layout and separators the same on
                    ' any server locale.
                    strhtmlcontent = strhtmlcontent.Replace("[DOB]", CType(dtPatient.Rows(0)("PTD_DOB"), DateTime).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                End If

                ' VisitDate must be present in the request, because Trim is called on it directly.
                ' The value is printed as received, encoded but not reparsed as a date.
                If Request("VisitDate").Trim.Length > 0 Then
                    strhtmlcontent = strhtmlcontent.Replace("[DoVisit]", HttpUtility.HtmlEncode(Request("VisitDate")))
                Else
                    strhtmlcontent = strhtmlcontent.Replace("[DoVisit]", "")
                End If
                strhtmlcontent = strhtmlcontent.Replace("[Mobile]", HttpUtility.HtmlEncode(dtPatient.Rows(0)("PTC_MOBILE").ToString()))
                ' The doctor lookup may return nothing for an unknown DoCode. In that case the
                ' three doctor tokens are blanked rather than left visible.
                If dtDoc.Rows.Count > 0 Then
                    strhtmlcontent = strhtmlcontent.Replace("[DoctorName]", HttpUtility.HtmlEncode(dtDoc.Rows(0)("DocName").ToString()))
                    strhtmlcontent = strhtmlcontent.Replace("[DocQualification]", HttpUtility.HtmlEncode(dtDoc.Rows(0)("DocQualification").ToString()))
                    strhtmlcontent = strhtmlcontent.Replace("[Speciality]", HttpUtility.HtmlEncode(dtDoc.Rows(0)("DocSpeciality").ToString()))
                Else
                    strhtmlcontent = strhtmlcontent.Replace("[DoctorName]", "")
                    strhtmlcontent = strhtmlcontent.Replace("[DocQualification]", "")
                    strhtmlcontent = strhtmlcontent.Replace("[Speciality]", "")
                End If
                strhtmlcontent = strhtmlcontent.Replace("[Nationality]", HttpUtility.HtmlEncode(dtPatient.Rows(0)("PTC_NATIONALITY").ToString()))
                ' The print timestamp uses a 12-hour clock with the invariant AM/PM designator,
                ' for example 03:07:09 PM.
                strhtmlcontent = strhtmlcontent.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                ' The registration date (PTD_DATE) is formatted into the variable named dob. A
                ' null value gives an empty string, as for the birth date above.
                If IsDBNull(dtPatient.Rows(0)("PTD_DATE")) Then
                    dob = ""
                Else
                    dob = CType(dtPatient.Rows(0)("PTD_DATE"), DateTime).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                End If

                strhtmlcontent = strhtmlcontent.Replace("[RegDate]", dob)
                ' The user name comes from the session, is proper-cased and is inserted without
                ' encoding.
                strhtmlcontent = strhtmlcontent.Replace("[UserName]", StrConv(Session("UserName"), vbProperCase))

            End If
            Dim sw As New StringWriter
            Dim hw As New HtmlTextWriter(sw)
            Dim objOpConsult As New OpConsultBLL
            Dim objOpConsultDto As New OpConsultDto
            Dim strLab As String = ""
            Dim strRadiology As String = ""
            ' These two tokens are blanked outside the patient check, so they never appear in this
            ' print.
            strhtmlcontent = strhtmlcontent.Replace("[Details]", "")
            strhtmlcontent = strhtmlcontent.Replace("[Treatment]", "")
            objOpConsultDto = objOpConsult.GetOpConsultation(Request("VisitNo"), Request("pt_no"), Request("DoCode"), "N")

            ' LoadRadiology supplies the results markup only when Page is exactly RADIOLOGY. This
            ' same condition relabels the summary heading in the template.
            If (Request("Page") = "RADIOLOGY") Then
                strLab = LoadRadiology()
                strhtmlcontent = strhtmlcontent.Replace("[Patient Treatment Summary]", "Radiology Results")
            End If
            ' The Radiology Results subtitle is prepended only when there is some results markup,
            ' so an empty result prints neither heading nor body.
            If strLab <> "" Then
                If Request("Page") = "RADIOLOGY" Then
                    strLab = ("<h3 class='PrintSubTitle' >Radiology Results</h3> <br/>") + strLab
                End If
            End If
            ' [Lab] is always replaced, with an empty string when no results were produced.
            strhtmlcontent = strhtmlcontent.Replace("[Lab]", strLab)

            ' The finished HTML becomes the inner markup of the print area. Because this is the
            ' last step, a failure earlier leaves the area untouched.
            Me.PrintAreaDiv.InnerHtml = strhtmlcontent

        Catch ex As Exception
            Dim gen As New GenFunction
            ' A fresh GenFunction is created here, because the one from the Try block is scoped
            ' inside it.
            gen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try
    End Sub
#End Region

#Region "Police Information"

    ''' <summary>
    ''' Prints the accident register cum wound certificate for the given patient, visit slot, doctor
    ''' and patient type. The request's type value chooses between the standard layout and the form2
    ''' medico-legal layout. For the standard layout, ArSlno supplies the print count that numbers
    ''' repeat copies.
    ''' </summary>
    Private Sub AccidentCumWoundCertificatePrint(_ptno As String, _vscslno As String, _docode As String, _pttype As String)
        Dim dtPTR As New DataTable
        Dim objHospital As New HospitalBLL
        Dim dtHospial As New DataTable
        Dim strhtmlcontent As String = ""
        Dim genFun As GenFunction


        Dim sb As New StringBuilder
        Dim objSetting As New SettingsBLL
        Dim strInstitution As String
        Dim FormType As String
        Dim LoadPrint As Integer
        Dim csStr As String
        Dim HtmlTemplate As String = ""
        Dim PDFPath As String = ""
        strInstitution = ""
        FormType = ""
        Dim chksource As String = ""
        HtmlTemplate = ""
        Dim objAccidentRegWoundCertificateDto As New AccidentRegWoundCertificateDto
        Dim objAccidentRegWoundCertificateBLL As New AccidentRegWoundCertificateBLL
        ' LoadPrint starts at 0 and stays there for form2, because the print count is only looked
        ' up for the standard layout.
        LoadPrint = 0
        csStr = ""
        ' genFun is created before the Try, so the Catch block can always use it for logging.
        genFun = New GenFunction
        Try
            ' RunScript hides the period selector on the client, since it has no role in a
            ' certificate print.
            RunScript("$('#divPeriod').hide();", True)
            spTitle.InnerText = ""
            Dim strpath As String = Server.MapPath("~") + "\html\"
            Dim objFile As FileInfo
            FormType = Request.QueryString("type")
            chksource = ""
            Dim myStringDecode As String
            Dim sr As StreamReader
            ' form2 uses its own template and also reveals the print-certificate image on the
            ' client.
            If FormType = "form2" Then
                RunScript("$('#imgPrintCertificate').show();", True)
                HtmlTemplate = "AccidentRegWoundCertificateform2.htm"
            Else
                HtmlTemplate = "AccidentRegWoundCertificate.htm"
            End If

            ' form2 skips the print-count and rights lookups, leaving LoadPrint at 0 and chksource
            ' empty.
            If FormType = "form2" Then

            Else
                LoadPrint = objAccidentRegWoundCertificateBLL.LoadPrintCount(Request("ArSlno"))
                ' chksource is later compared with "O". It can only become non-empty if
                ' LoadSpecificRights sets it through its argument.
                LoadSpecificRights(chksource)
            End If

            objFile = New FileInfo(strpath & HtmlTemplate)
            sr = objFile.OpenText()
            myStringDecode = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()

            dtHospial = objHospital.RetrieveAsDt
            genFun.HospitalInformation(myStringDecode, "")
            ' Heading rules: form2 prints Medico-Legal Report. A print count of 0, or a chksource
            ' of "O", prints the plain title. Otherwise the title is marked as a numbered copy,
            ' using the count plus one.
            If FormType = "form2" Then
                myStringDecode = myStringDecode.Replace("[Heading]", "Medico-Legal Report")
            ElseIf (LoadPrint = 0) Then
                myStringDecode = myStringDecode.Replace("[Heading]", "ACCIDENT REGISTER CUM WOUND CERTIFICATE")
            Else
                If (chksource = "O") Then
                    myStringDecode = myStringDecode.Replace("[Heading]", "ACCIDENT REGISTER CUM WOUND CERTIFICATE")
                Else
                    Dim Heading As String = ""
                    ' The copy number is the count plus one. A count of 1 gives SECOND and 2 gives
                    ' THIRD. From 3 on, the number is followed by "th", so a count of 3 gives
                    ' "4th" and the heading ends "(4th  COPY)", with two spaces as built below.
                    Select Case LoadPrint
                        Case 1
                            Heading = "SECOND"
                        Case 2
                            Heading = "THIRD"
                        Case Else
                            Heading = CStr((LoadPrint + 1)) + "th"
                    End Select

                    myStringDecode = myStringDecode.Replace("[Heading]", "ACCIDENT REGISTER CUM WOUND CERTIFICATE" + "(" + Heading + "  COPY)")
                End If
            End If


            ' The subtitle is the same fixed text for every layout and copy.
            myStringDecode = myStringDecode.Replace("[Subtitle]", "(As Per  Hospital Records)")
            ' The certificate record is loaded with the method's own parameters, not with request
            ' values. If it is Nothing, the method returns without writing anything to the print
            ' area.
            objAccidentRegWoundCertificateDto = objAccidentRegWoundCertificateBLL.LoadAccidentRegWoundCert(_ptno, _vscslno, _docode, _pttype)
            If IsNothing(objAccidentRegWoundCertificateDto) Then Exit Sub
            With objAccidentRegWoundCertificateDto

                myStringDecode = myStringDecode.Replace("[HWPLINFORMED]", HttpUtility.HtmlEncode(CStr(.HowPoliceInformed)))
                myStringDecode = myStringDecode.Replace("[PTNO]", HttpUtility.HtmlEncode(CStr(.PtNo)))
                myStringDecode = myStringDecode.Replace("[OPPTNO]", HttpUtility.HtmlEncode(CStr(.OpPtno)))
                myStringDecode = myStringDecode.Replace("[IPPTNO]", HttpUtility.HtmlEncode(CStr(.IpPtno)))
                ' The examination date is formatted directly, with no empty check, unlike the
                ' admission, discharge and inform dates below.
                myStringDecode = myStringDecode.Replace("[DTEXAM]", .DTExam.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                myStringDecode = myStringDecode.Replace("[PTNAME]", HttpUtility.HtmlEncode(CStr(.PtName)))
                myStringDecode = myStringDecode.Replace("[AGE]", HttpUtility.HtmlEncode(CStr(.PtAge)))
                myStringDecode = myStringDecode.Replace("[RELIGION]", HttpUtility.HtmlEncode(CStr(.PtRelegion)))
                myStringDecode = myStringDecode.Replace("[OCCUPATION]", HttpUtility.HtmlEncode(CStr(.PtOccupation)))
                ' The PtFname value is always printed with a "Mr." prefix.
                myStringDecode = myStringDecode.Replace("[PTFNAME]", "Mr." + HttpUtility.HtmlEncode(CStr(.PtFname)))
                ' As in the radiology print, the sex code goes through GetGender and the result is
                ' not encoded.
                myStringDecode = myStringDecode.Replace("[SEX]", GetGender(.PtSex))
                myStringDecode = myStringDecode.Replace("[ADDRESS]", HttpUtility.HtmlEncode(CStr(.PtAddr)))
                myStringDecode = myStringDecode.Replace("[MARK1]", HttpUtility.HtmlEncode(CStr(.Idf1)))
                myStringDecode = myStringDecode.Replace("[MARK2]", HttpUtility.HtmlEncode(CStr(.Idf2)))
                myStringDecode = myStringDecode.Replace("[WHOMBR]", HttpUtility.HtmlEncode(CStr(.WhomBRT)))
                myStringDecode = myStringDecode.Replace("[CAUSE]", HttpUtility.HtmlEncode(CStr(.Cause)))
                myStringDecode = myStringDecode.Replace("[INJURIES]", HttpUtility.HtmlEncode(CStr(.ClinicalInj)))
                myStringDecode = myStringDecode.Replace("[SHEETS]", HttpUtility.HtmlEncode(CStr(.Sheets)))


                ' The boolean Dying flag is printed as the words Yes or No.
                If .Dying = True Then
                    myStringDecode = myStringDecode.Replace("[DYING]", "Yes")
                Else
                    myStringDecode = myStringDecode.Replace("[DYING]", "No")
                End If


                myStringDecode = myStringDecode.Replace("[INFORMED]", HttpUtility.HtmlEncode(CStr(.PMInformPlace)))
                myStringDecode = myStringDecode.Replace("[STATION]", HttpUtility.HtmlEncode(CStr(.policestation)))
                myStringDecode = myStringDecode.Replace("[INVGST]", HttpUtility.HtmlEncode(CStr(.Invgst)))
                ' For a DateTime, comparing with Nothing tests for DateTime.MinValue, so an unset
                ' admission or discharge date prints blank. IIf evaluates both branches, but
                ' formatting MinValue does not throw.
                myStringDecode = myStringDecode.Replace("[ADMDATE]", IIf(.AdmDate = Nothing, "", .AdmDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)))
                myStringDecode = myStringDecode.Replace("[DISDATE]", IIf(.DisDate = Nothing, "", .DisDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)))
                myStringDecode = myStringDecode.Replace("[CONDIS]", HttpUtility.HtmlEncode(CStr(.DisCondition)))
                myStringDecode = myStringDecode.Replace("[OPNINJ]", HttpUtility.HtmlEncode(CStr(.InjuryOpinion)))
                ' The institution name is read from the MULTIHOSPITAL table for the session's
                ' hoCode, with any single quotes doubled inside the criteria literal.
                strInstitution = objAccidentRegWoundCertificateBLL.GetSpField("MHC_DESC", "MULTIHOSPITAL", "MH_CODE='" & Replace(CStr(Session("hoCode")), "'", "''") & "'", "N")
                myStringDecode = myStringDecode.Replace("[INSTITUTION]", HttpUtility.HtmlEncode(strInstitution))
                myStringDecode = myStringDecode.Replace("[STATION]", HttpUtility.HtmlEncode(CStr(.station)))

                ' A photo is shown only when the hospital row has an image path and the record has
                ' a photo file name. Only the first hospital row is read.
                If Not IsDBNull(dtHospial.Rows(0)("PtImgPath")) And .PatientPhoto.Length > 0 Then
                    ' The image source is the hospital's image path, then \PatientPhoto\, then the
                    ' encoded file name. The path part is inserted without encoding.
                    myStringDecode = myStringDecode.Replace("[IMGPHOTO]", "<img src='" & dtHospial.Rows(0)("PtImgPath") & "\PatientPhoto\" & HttpUtility.HtmlEncode(CStr(.PatientPhoto)) & "' id='imgPhoto'  class='LGShadow LGBorder' style='padding: 4px; border-color: rgb(168, 168, 168); height: 100px;' />")
                Else

                    myStringDecode = myStringDecode.Replace("[IMGPHOTO]", "")
                End If
                myStringDecode = myStringDecode.Replace("[PRNO]", HttpUtility.HtmlEncode(CStr(.policerptno)))
                myStringDecode = myStringDecode.Replace("[PLACEOFACCIDENT]", HttpUtility.HtmlEncode(CStr(.AccePlace)))
                ' One inform timestamp feeds two tokens: the date part as dd/MM/yyyy and the time
                ' part as hh:mm:ss tt. Both are blank when the timestamp is unset.
                myStringDecode = myStringDecode.Replace("[DATEINFORM]", IIf(.InfoDate = Nothing, "", .InfoDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)))
                myStringDecode = myStringDecode.Replace("[TIMEINFORM]", IIf(.InfoDate = Nothing, "", .InfoDate.ToString("hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)))
                myStringDecode = myStringDecode.Replace("[DIAGNOSIS]", HttpUtility.HtmlEncode(CStr(.diagnosis)))
                myStringDecode = myStringDecode.Replace("[WEAPON]", HttpUtility.HtmlEncode(CStr(.WponorPoisn)))
                myStringDecode = myStringDecode.Replace("[REMARKS]", HttpUtility.HtmlEncode(CStr(.Remarks)))

                myStringDecode = myStringDecode.Replace("[PTYPE]", HttpUtility.HtmlEncode(CStr(.PayType)))

                ' A non-empty payment type labels the number as DD No and puts ": " before it.
                ' With no payment type the label is blank and the number is printed bare.
                If .PayType <> "" Then
                    myStringDecode = myStringDecode.Replace("[PAYMENTLABEL]", "DD No")
                    myStringDecode = myStringDecode.Replace("[PAYMENTNO]", ": " + HttpUtility.HtmlEncode(CStr(.PayNo)))
                Else
                    myStringDecode = myStringDecode.Replace("[PAYMENTLABEL]", "")
                    myStringDecode = myStringDecode.Replace("[PAYMENTNO]", HttpUtility.HtmlEncode(CStr(.PayNo)))
                End If
                ' The medical officer's name is always printed with a "Dr." prefix.
                myStringDecode = myStringDecode.Replace("[MEDICALOFFICER]", "Dr." & HttpUtility.HtmlEncode(CStr(.MedOfficer)))
                ' The DOI value fills [DATE] as a date only, with no time part.
                myStringDecode = myStringDecode.Replace("[DATE]", .DOI.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                myStringDecode = myStringDecode.Replace("[ISSUED]", HttpUtility.HtmlEncode(CStr(.IssuedTo)))
                myStringDecode = myStringDecode.Replace("[REQNO]", HttpUtility.HtmlEncode(CStr(.ReqNo)))


                '--- End Accident Register Information
                myStringDecode = myStringDecode.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                ' The session user name is converted to a string before proper-casing and, as in
                ' the radiology print, is not encoded.
                myStringDecode = myStringDecode.Replace("[UserName]", StrConv(CType(Session("UserName"), String), VbStrConv.ProperCase))
            End With

            ' The print area is assigned only once every token inside the With block has been
            ' replaced.
            Me.PrintAreaDiv.InnerHtml = myStringDecode

        Catch ex As Exception
            ' The log entry is built the same way as in the radiology print: method name,
            ' exception message and the raw request URL.
            genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub

    ''' <summary>
    ''' Prints the police intimation form for the given patient, visit slot and doctor. Eight status
    ''' lines are shown as disabled checkboxes, and the line selected by the record's PIoption is
    ''' ticked with its details filled in.
    ''' </summary>
    Private Sub PoliceIntimationForm(_ptno As String, _vscslno As String, _docode As String)
        Dim objHospital As New HospitalBLL
        Dim dtHospial As New DataTable
        Dim strhtmlcontent As String = ""
        Dim genFun As GenFunction
        ' As in the certificate print, the helper exists before the Try, so the Catch can log
        ' through it.
        genFun = New GenFunction


        Dim objAccidentRegWoundCertificateBLL As New AccidentRegWoundCertificateBLL
        Dim objPoliceIntimationDto As New PoliceIntimationDto
        Dim sb As New StringBuilder
        Dim objSetting As New SettingsBLL
        Dim strInstitution As String
        Dim csStr As String
        Dim HtmlTemplate As String = ""
        strInstitution = ""

        Try
            RunScript("$('#divPeriod').hide();", True)
            spTitle.InnerText = ""
            Dim strpath As String = Server.MapPath("~") + "\html\"

            Dim objFile As New FileInfo(strpath & "PoliceIntimation.htm")
            Dim sr As StreamReader = objFile.OpenText()
            strhtmlcontent = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            genFun.HospitalInformation(strhtmlcontent, "")
            ' The heading is fixed for this form, and there are no copy numbers.
            strhtmlcontent = strhtmlcontent.Replace("[Heading]", "POLICE INTIMATION FORM")
            ' If no intimation record exists, the method returns before the print area is
            ' assigned.
            objPoliceIntimationDto = objAccidentRegWoundCertificateBLL.LoadPoliceIntimation(_ptno, _vscslno, _docode)
            If IsNothing(objPoliceIntimationDto) Then Exit Sub
            With objPoliceIntimationDto
                strhtmlcontent = strhtmlcontent.Replace("[REFNO]", HttpUtility.HtmlEncode(CStr(.PIrefno)))
                strhtmlcontent = strhtmlcontent.Replace("[PITO]", HttpUtility.HtmlEncode(CStr(.PIto)))
                ' These two tokens use Format rather than ToString with the invariant culture.
                ' Parts that depend on culture, such as the AM/PM designator, therefore follow the
                ' thread's current culture.
                strhtmlcontent = strhtmlcontent.Replace("[DATE]", Format(.PIdate, "dd/MM/yyyy"))
                strhtmlcontent = strhtmlcontent.Replace("[TIME]", Format(.PIdate, "hh:mm tt"))
                strhtmlcontent = strhtmlcontent.Replace("[PTNAME]", HttpUtility.HtmlEncode(CStr(.PIPtName)))
                strhtmlcontent = strhtmlcontent.Replace("[PTAGE]", HttpUtility.HtmlEncode(CStr(.PIPtAge)))
                strhtmlcontent = strhtmlcontent.Replace("[ADDR1]", HttpUtility.HtmlEncode(CStr(.PIPtAddr1)))
                strhtmlcontent = strhtmlcontent.Replace("[ADDR2]", HttpUtility.HtmlEncode(CStr(.PIPtAddr2)))
                strhtmlcontent = strhtmlcontent.Replace("[ADDR3]", HttpUtility.HtmlEncode(CStr(.PIPtAddr3)))
                strhtmlcontent = strhtmlcontent.Replace("[PHNO]", HttpUtility.HtmlEncode(CStr(.PIPtPhno)))
                strhtmlcontent = strhtmlcontent.Replace("[INJUARYCAUSE]", HttpUtility.HtmlEncode(CStr(.PIPtInjCause)))
                strhtmlcontent = strhtmlcontent.Replace("[CMO]", HttpUtility.HtmlEncode(CStr(.PIPtCmo)))
                ' Val turns PIoption into a number, and the branch for that number ticks its own
                ' line and renders the other seven unticked with dotted blanks. Option 1 fills its
                ' blank from PIdata1. Options 2, 5, 6 and 7 fill two blanks from PIdata1 and
                ' PIdata2. Options 3, 4 and 8 have no blanks. Any other value, such as 0 or text
                ' that does not start with a digit, matches no branch, and the [OPTION1] to
                ' [OPTION8] tokens stay in the output as text.
                If Val(.PIoption) = 1 Then
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION1]", "<input type='checkbox' checked disabled /> Does not require admission and is being permitted to go home immediately / by <u>    " + HttpUtility.HtmlEncode(CStr(.PIdata1)) + "    </u>")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION2]", "<input type='checkbox' disabled/> Is being admitted to the hospital in ........... Ward ........... Floor.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION3]", "<input type='checkbox' disabled/> Is in a serious condition. Please come and record the statement immediately.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION4]", "<input type='checkbox' disabled/> Has been brought dead.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION5]", "<input type='checkbox' disabled/> Has expired on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION6]", "<input type='checkbox' disabled/> Has absconded from the hospital on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION7]", "<input type='checkbox' disabled/> Is being discharged from the hospital on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION8]", "<input type='checkbox' disabled/> Left against Medical Advice.")

                ElseIf Val(.PIoption) = 2 Then
                    ' For option 2, PIdata1 is printed as the ward and PIdata2 as the floor.
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION2]", "<input type='checkbox' checked disabled/> Is being admitted to the hospital in <u>    " + HttpUtility.HtmlEncode(CStr(.PIdata1)) + "    </u>ward<u>    " + HttpUtility.HtmlEncode(CStr(.PIdata2)) + "    </u>floor.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION1]", "<input type='checkbox' disabled/> Does not require admission and is being permitted to go home immediately/ by ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION3]", "<input type='checkbox' disabled/> Is in a serious condition. Please come and record the statement immediately.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION4]", "<input type='checkbox' disabled/> Has been brought dead.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION5]", "<input type='checkbox' disabled/> Has expired on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION6]", "<input type='checkbox' disabled/> Has absconded from the hospital on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION7]", "<input type='checkbox' disabled/> Is being discharged from the hospital on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION8]", "<input type='checkbox' disabled/> Left against Medical Advice.")
                ElseIf Val(.PIoption) = 3 Then
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION3]", "<input type='checkbox' checked disabled/> Is in a serious condition. Please come and record the statement immediately.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION1]", "<input type='checkbox' disabled/> Does not require admission and is being permitted to go home immediately/ by ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION2]", "<input type='checkbox' disabled/> Is being admitted to the hospital in ........... Ward ........... Floor.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION4]", "<input type='checkbox' disabled/> Has been brought dead.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION5]", "<input type='checkbox' disabled/> Has expired on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION6]", "<input type='checkbox' disabled/>  Has absconded from the hospital on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION7]", "<input type='checkbox' disabled/> Is being discharged from the hospital on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION8]", "<input type='checkbox' disabled/> Left against Medical Advice.")
                ElseIf Val(.PIoption) = 4 Then
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION4]", "<input type='checkbox' checked disabled/> Has been brought dead.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION1]", "<input type='checkbox'disabled/>  Does not require admission and is being permitted to go home immediately/ by ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION2]", "<input type='checkbox'disabled/> Is being admitted to the hospital in ........... Ward ........... Floor.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION3]", "<input type='checkbox'disabled/> Is in a serious condition. Please come and record the statement immediately.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION5]", "<input type='checkbox'disabled/> Has expired on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION6]", "<input type='checkbox'disabled/> Has absconded from the hospital on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION7]", "<input type='checkbox'disabled/> Is being discharged from the hospital on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION8]", "<input type='checkbox'disabled/> Left against Medical Advice.")
                ElseIf Val(.PIoption) = 5 Then
                    ' For option 5, PIdata1 and PIdata2 fill the "expired on" and "at" blanks,
                    ' each encoded and underlined.
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION5]", "<input type='checkbox' checked disabled/> Has expired on<u>    " + HttpUtility.HtmlEncode(CStr(.PIdata1)) + "    </u>at<u>    " + HttpUtility.HtmlEncode(CStr(.PIdata2)) + "    </u>")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION1]", "<input type='checkbox'disabled/> Does not require admission and is being permitted to go home immediately/ by ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION2]", "<input type='checkbox'disabled/> Is being admitted to the hospital in ........... Ward ........... Floor.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION3]", "<input type='checkbox'disabled/> Is in a serious condition. Please come and record the statement immediately.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION4]", "<input type='checkbox'disabled/> Has been brought dead.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION6]", "<input type='checkbox'disabled/> Has absconded from the hospital on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION7]", "<input type='checkbox'disabled/> Is being discharged from the hospital on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION8]", "<input type='checkbox'disabled/> Left against Medical Advice.")
                ElseIf Val(.PIoption) = 6 Then
                    ' For option 6, the same two data fields fill the absconded date and time
                    ' blanks.
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION6]", "<input type='checkbox' checked disabled/> Has absconded from the hospital on<u>    " + HttpUtility.HtmlEncode(CStr(.PIdata1)) + "    </u>at<u>    " + HttpUtility.HtmlEncode(CStr(.PIdata2)) + "    </u>")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION1]", "<input type='checkbox'disabled/> Does not require admission and is being permitted to go home immediately/ by ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION2]", "<input type='checkbox'disabled/> Is being admitted to the hospital in ........... Ward ........... Floor.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION3]", "<input type='checkbox'disabled/> Is in a serious condition. Please come and record the statement immediately.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION4]", "<input type='checkbox'disabled/> Has been brought dead.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION5]", "<input type='checkbox'disabled/> Has expired on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION7]", "<input type='checkbox'disabled/> Is being discharged from the hospital on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION8]", "<input type='checkbox'disabled/> Left against Medical Advice.")
                ElseIf Val(.PIoption) = 7 Then
                    ' For option 7, the same two data fields fill the discharge date and time
                    ' blanks.
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION7]", "<input type='checkbox' checked disabled/> Is being discharged from the hospital on<u>    " + HttpUtility.HtmlEncode(CStr(.PIdata1)) + "    </u>at<u>    " + HttpUtility.HtmlEncode(CStr(.PIdata2)) + "    </u>")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION1]", "<input type='checkbox'disabled/> Does not require admission and is being permitted to go home immediately/ by ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION2]", "<input type='checkbox'disabled/> Is being admitted to the hospital in ........... Ward ........... Floor.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION3]", "<input type='checkbox'disabled/> Is in a serious condition. Please come and record the statement immediately.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION4]", "<input type='checkbox'disabled/> Has been brought dead.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION5]", "<input type='checkbox'disabled/> Has expired on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION6]", "<input type='checkbox'disabled/> Has absconded from the hospital on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION8]", "<input type='checkbox'disabled/> Left against Medical Advice.")
                ElseIf Val(.PIoption) = 8 Then
                    ' Option 8 has no blanks, so only the tick changes.
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION8]", "<input type='checkbox' checked disabled/> Left against Medical Advice.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION1]", "<input type='checkbox'disabled/> Does not require admission and is being permitted to go home immediately/ by ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION2]", "<input type='checkbox'disabled/> Is being admitted to the hospital in ........... Ward ........... Floor.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION3]", "<input type='checkbox'disabled/> Is in a serious condition. Please come and record the statement immediately.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION4]", "<input type='checkbox'disabled/> Has been brought dead.")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION5]", "<input type='checkbox'disabled/> Has expired on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION6]", "<input type='checkbox'disabled/> Has absconded from the hospital on ........... at ........... ")
                    strhtmlcontent = strhtmlcontent.Replace("[OPTION7]", "<input type='checkbox'disabled/> Is being discharged from the hospital on ........... at ........... ")
                End If



                ' The print timestamp uses the invariant culture, unlike the [DATE] and [TIME]
                ' tokens above.
                strhtmlcontent = strhtmlcontent.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                strhtmlcontent = strhtmlcontent.Replace("[UserName]", StrConv(CType(Session("UserName"), String), VbStrConv.ProperCase))

                ' Here the print area is assigned inside the With block. It is therefore only set
                ' once a record has been loaded and every option token has been handled.
                Me.PrintAreaDiv.InnerHtml = strhtmlcontent

            End With
        Catch ex As Exception
            ' Failures are logged with the method name and raw URL, and the preview area keeps its
            ' earlier content.
            genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub

#End Region

End Class
