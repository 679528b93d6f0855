Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.PdfGenerator
Imports System.Reflection
Imports System.ComponentModel
Imports System.Globalization

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "Spectacle Prescriptions - As per hospital record"
    ''' <summary>
    ''' Fills the old-format spectacle prescription template for one visit and puts the result in
    ''' PrintAreaDiv. It reads the whole template, fetches the prescription, and replaces each
    ''' bracketed placeholder either with a value from the first returned row or with an empty
    ''' string. When the query returns no rows, the template is still shown, with its placeholders
    ''' left as they are.
    ''' </summary>
    Private Sub SpectacleprescriptionOld(ByVal _ptno As String, ByVal _vscslno As String, ByVal _docode As String, ByVal _pttype As String)
        Dim sb As Text.StringBuilder
        Dim Setbll As SettingsBLL
        Dim setdto As HospitalSettingsDto
        Dim dt_hospital As New DataTable
        Dim bll_hospital As New HospitalBLL, bll_patient As New PatientBLL
        Dim str_filepath As String
        Dim stream As StreamReader
        Dim html, cssstyle As String
        html = ""
        str_filepath = ""
        Dim str_LGcode As String = ""
        Dim dt_top As New DataTable
        Dim str_printedby As String = ""
        Dim StrSQL As String = ""

        Dim Speclist As System.Collections.Generic.List(Of SpectacleDto)
        Dim spectacledto As New SpectacleDto
        Dim specbll As New SpectacleBLL
        Dim spectacledt As New DataTable
        Dim dtHospital As System.Data.DataTable
        Dim dtGraphicalImages As DataTable
        Dim Age As Integer
        Setbll = New SettingsBLL
        sb = New System.Text.StringBuilder
        Dim _str As GenFunction = New GenFunction

        Try
            RunScript("$('#divPeriod').hide();", True)
            spTitle.InnerText = ""
            ' The template folder is the site root's mapped physical path plus the html subfolder,
            ' joined with a backslash, so the template must sit on disk under that folder.
            str_filepath = Server.MapPath("~") & "\html\"
            str_LGcode = Request.QueryString("type")

            cssstyle = "SpectaclePescriptionOld.htm"

            Dim strfstr As New FileInfo(str_filepath + cssstyle)
            stream = strfstr.OpenText
            ' The template is HTML-decoded once, before any placeholder is replaced, so values
            ' substituted afterwards are inserted exactly as built below and are never decoded.
            html = Server.HtmlDecode(stream.ReadToEnd)
            stream.Close()
            _str.HospitalInformation(html, "")

            html = html.Replace("[Heading]", "SPECTACLE PRESCRIPTION")
            html = html.Replace("[Subtitle]", "(As Per  Hospital Records)")

            Dim ptcondition As String = ""
            Dim strGender As String = ""
            ' OP visits always query with eye code 0. Other visit types take EyeCode from the
            ' request through Val: a missing or non-numeric value also gives 0, and "12abc" gives
            ' 12.
            If _pttype = "OP" Then
                ptcondition = "pt_no='" + _ptno + "'and do_code='" + _docode + "' and vsc_slno='" + _vscslno + "'"
                spectacledt = specbll.GetSpectaclePrescriptionforprint(_ptno, _vscslno, _docode, 0)
            Else
                Dim eyecode As Long = Val(Request("EyeCode"))
                spectacledt = specbll.GetSpectaclePrescriptionforprint(_ptno, _vscslno, _docode, eyecode)

            End If

            If spectacledt.Rows.Count > 0 Then
                ' Only the first row is used. The patient name is HTML-encoded, and the trailing &
                ' "" turns a DBNull name into an empty string instead of throwing.
                html = html.Replace("[PTNO]", spectacledt.Rows(0)("pt_no"))
                html = html.Replace("[PTNAME]", HttpUtility.HtmlEncode(spectacledt.Rows(0)("ptname") & ""))
                If Not IsDBNull(spectacledt.Rows(0)("ptn_yearage")) Then
                    ' Age gets a "Y" suffix, so 42 prints as "42Y".
                    html = html.Replace("[AGE]", (spectacledt.Rows(0)("ptn_yearage") & "Y"))
                Else
                    html = html.Replace("[AGE]", "")
                End If
                strGender = GetGender(spectacledt.Rows(0)("PTC_SEX"))
                html = html.Replace("[SEX]", strGender)
                ' These four columns have no DBNull check, so the query must return values for
                ' them; a DBNull would throw and the whole print would end in the Catch.
                html = html.Replace("[PATSAL]", spectacledt.Rows(0)("PatSacAlias"))
                html = html.Replace("[DSALU]", spectacledt.Rows(0)("DocSacAlias"))
                html = html.Replace("[MEDICALOFFICER]", spectacledt.Rows(0)("doc_name"))
                html = html.Replace("[DEPARTMENT]", spectacledt.Rows(0)("department"))


                If Not IsDBNull(spectacledt.Rows(0)("ptc_mobile")) Then
                    html = html.Replace("[MOBILE]", spectacledt.Rows(0)("ptc_mobile"))
                Else
                    html = html.Replace("[MOBILE]", "")
                End If
                ' The address joins ptc_loadd1 and ptc_loadd3 with a comma. When only ptc_loadd3
                ' has a value, the result starts with a comma: null and "B" give ",B".
                Dim address As String = ""
                If Not IsDBNull(spectacledt.Rows(0)("ptc_loadd1")) Then
                    address = spectacledt.Rows(0)("ptc_loadd1")
                End If

                If Not IsDBNull(spectacledt.Rows(0)("ptc_loadd3")) Then
                    address = address & "," & spectacledt.Rows(0)("ptc_loadd3")
                End If
                html = html.Replace("[ADDRESS]", HttpUtility.HtmlEncode(address))

                'Spec DVR
                If Not IsDBNull(spectacledt.Rows(0)("SP_RIGHT_VAL")) Then
                    ' The sign column is placed in front of the value, which is formatted to two
                    ' decimals with the current culture. For example, "+" and 1.5 give "+1.50";
                    ' with no sign the result is "1.50".
                    If Not IsDBNull(spectacledt.Rows(0)("SPHRIGHT_PLUS")) Then
                        html = html.Replace("[SPHDVR]", spectacledt.Rows(0)("SPHRIGHT_PLUS").ToString() + Convert.ToDecimal(spectacledt.Rows(0)("SP_RIGHT_VAL")).ToString("0.00"))
                    Else
                        html = html.Replace("[SPHDVR]", Convert.ToDecimal(spectacledt.Rows(0)("SP_RIGHT_VAL")).ToString("0.00"))
                    End If
                Else
                    html = html.Replace("[SPHDVR]", "")
                End If


                'Cyl DVR
                If Not IsDBNull(spectacledt.Rows(0)("CYL_RIGHT_VAL")) Then
                    If Not IsDBNull(spectacledt.Rows(0)("CYLRIGHT_PLUS")) Then
                        html = html.Replace("[CYLDVR]", spectacledt.Rows(0)("CYLRIGHT_PLUS").ToString() + Convert.ToDecimal(spectacledt.Rows(0)("CYL_RIGHT_VAL")).ToString("0.00"))
                    Else
                        html = html.Replace("[CYLDVR]", Convert.ToDecimal(spectacledt.Rows(0)("CYL_RIGHT_VAL")).ToString("0.00"))
                    End If
                Else
                    html = html.Replace("[CYLDVR]", "")
                End If

                'Cyl Axis DVR
                If Not IsDBNull(spectacledt.Rows(0)("CYL_RIGHT_AXIS")) Then
                    ' The axis is printed only when Val of the column is greater than 0, followed
                    ' by the HTML degree-sign entity, so 90 becomes "90&#176;". Zero, negative or
                    ' non-numeric axes print blank.
                    If Val(spectacledt.Rows(0)("CYL_RIGHT_AXIS")) > 0 Then
                        html = html.Replace("[AXISDVR]", spectacledt.Rows(0)("CYL_RIGHT_AXIS") & "&#176;")
                    Else
                        html = html.Replace("[AXISDVR]", "")
                    End If
                Else
                    html = html.Replace("[AXISDVR]", "")
                End If


                'Spec NVR
                If Not IsDBNull(spectacledt.Rows(0)("RIGHT_NEAR")) Then
                    ' A present sign column also fills [SPHNVRADD] with "(Add)". Without a sign,
                    ' the value prints alone and the marker is blank, and a null near value blanks
                    ' both.
                    If Not IsDBNull(spectacledt.Rows(0)("NEAR_RIGHT_PLUS")) Then
                        html = html.Replace("[SPHNVR]", spectacledt.Rows(0)("NEAR_RIGHT_PLUS").ToString() + Convert.ToDecimal(spectacledt.Rows(0)("RIGHT_NEAR")).ToString("0.00"))
                        html = html.Replace("[SPHNVRADD]", "(Add)")
                    Else
                        html = html.Replace("[SPHNVR]", Convert.ToDecimal(spectacledt.Rows(0)("RIGHT_NEAR")).ToString("0.00"))
                        html = html.Replace("[SPHNVRADD]", "")
                    End If
                Else
                    html = html.Replace("[SPHNVR]", "")
                    html = html.Replace("[SPHNVRADD]", "")
                End If

                'Cyl NVR

                If Not IsDBNull(spectacledt.Rows(0)("CYL_RIGHT_VAL")) Then
                    If Not IsDBNull(spectacledt.Rows(0)("CYLRIGHT_PLUS")) Then
                        html = html.Replace("[CYLNVR]", spectacledt.Rows(0)("CYLRIGHT_PLUS").ToString() + Convert.ToDecimal(spectacledt.Rows(0)("CYL_RIGHT_VAL")).ToString("0.00"))
                    Else
                        html = html.Replace("[CYLNVR]", Convert.ToDecimal(spectacledt.Rows(0)("CYL_RIGHT_VAL")).ToString("0.00"))
                    End If
                Else
                    html = html.Replace("[CYLNVR]", "")
                End If

                'Cyl Axis NVR
                If Not IsDBNull(spectacledt.Rows(0)("CYL_RIGHT_AXIS")) Then
                    If Val(spectacledt.Rows(0)("CYL_RIGHT_AXIS")) > 0 Then
                        html = html.Replace("[AXISNVR]", spectacledt.Rows(0)("CYL_RIGHT_AXIS") & "&#176;")
                    Else
                        html = html.Replace("[AXISNVR]", "")
                    End If
                Else
                    html = html.Replace("[AXISNVR]", "")
                End If

                'Spec DVL
                If Not IsDBNull(spectacledt.Rows(0)("SP_LEFT_VAL")) Then
                    If Not IsDBNull(spectacledt.Rows(0)("SPHLEFT_PLUS")) Then
                        html = html.Replace("[SPHDVL]", spectacledt.Rows(0)("SPHLEFT_PLUS").ToString() + Convert.ToDecimal(spectacledt.Rows(0)("SP_LEFT_VAL")).ToString("0.00"))
                    Else
                        html = html.Replace("[SPHDVL]", Convert.ToDecimal(spectacledt.Rows(0)("SP_LEFT_VAL")).ToString("0.00"))
                    End If
                Else
                    html = html.Replace("[SPHDVL]", "")
                End If
                'Cyl DVL

                If Not IsDBNull(spectacledt.Rows(0)("CYL_LEFT_VAL")) Then
                    If Not IsDBNull(spectacledt.Rows(0)("CYLLEFT_PLUS")) Then
                        html = html.Replace("[CYLDVL]", spectacledt.Rows(0)("CYLLEFT_PLUS").ToString() + Convert.ToDecimal(spectacledt.Rows(0)("CYL_LEFT_VAL")).ToString("0.00"))
                    Else
                        html = html.Replace("[CYLDVL]", Convert.ToDecimal(spectacledt.Rows(0)("CYL_LEFT_VAL")).ToString("0.00"))
                    End If
                Else
                    html = html.Replace("[CYLDVL]", "")
                End If

                'Cyl Axis DVL
                If Not IsDBNull(spectacledt.Rows(0)("CYL_LEFT_AXIS")) Then
                    If Val(spectacledt.Rows(0)("CYL_LEFT_AXIS")) > 0 Then
                        html = html.Replace("[AXISDVL]", spectacledt.Rows(0)("CYL_LEFT_AXIS") & "&#176;")
                    Else
                        html = html.Replace("[AXISDVL]", "")
                    End If
                Else
                    html = html.Replace("[AXISDVL]", "")
                End If
                'Spec NVL
                If Not IsDBNull(spectacledt.Rows(0)("LEFT_NEAR")) Then
                    If Not IsDBNull(spectacledt.Rows(0)("NEAR_LEFT_PLUS")) Then
                        ' The & operator here gives the same text as the + used in the other
                        ' sign-plus-value joins, such as "+2.00".
                        html = html.Replace("[SPHNVL]", spectacledt.Rows(0)("NEAR_LEFT_PLUS") & Convert.ToDecimal(spectacledt.Rows(0)("LEFT_NEAR")).ToString("0.00"))
                        html = html.Replace("[SPHNVLADD]", "(Add)")
                    Else
                        html = html.Replace("[SPHNVL]", Convert.ToDecimal(spectacledt.Rows(0)("LEFT_NEAR")).ToString("0.00"))
                        html = html.Replace("[SPHNVLADD]", "")
                    End If
                Else
                    html = html.Replace("[SPHNVL]", "")
                    html = html.Replace("[SPHNVLADD]", "")
                End If

                'Cyl NVL
                If Not IsDBNull(spectacledt.Rows(0)("CYL_LEFT_VAL")) Then
                    ' Like the right eye, the left-eye near cylinder and axis reuse the left
                    ' distance columns CYL_LEFT_VAL, CYLLEFT_PLUS and CYL_LEFT_AXIS.
                    If Not IsDBNull(spectacledt.Rows(0)("CYLLEFT_PLUS")) Then
                        html = html.Replace("[CYLNVL]", spectacledt.Rows(0)("CYLLEFT_PLUS").ToString() + Convert.ToDecimal(spectacledt.Rows(0)("CYL_LEFT_VAL")).ToString("0.00"))
                    Else
                        html = html.Replace("[CYLNVL]", Convert.ToDecimal(spectacledt.Rows(0)("CYL_LEFT_VAL")).ToString("0.00"))
                    End If
                Else
                    html = html.Replace("[CYLNVL]", "")
                End If

                'Cyl Axis NVL
                If Not IsDBNull(spectacledt.Rows(0)("CYL_LEFT_AXIS")) Then
                    If Val(spectacledt.Rows(0)("CYL_LEFT_AXIS")) > 0 Then
                        html = html.Replace("[AXISNVL]", spectacledt.Rows(0)("CYL_LEFT_AXIS") & "&#176;")
                    Else
                        html = html.Replace("[AXISNVL]", "")
                    End If
                Else
                    html = html.Replace("[AXISNVL]", "")
                End If

                'LeftEyeRemarks
                If Not IsDBNull(spectacledt.Rows(0)("ANT_LEFT_REMARK")) Then
                    ' The free-text remarks and the advice are HTML-encoded. The other
                    ' prescription fields below are inserted without encoding.
                    html = html.Replace("[LEFTEYEREMARKS]", HttpUtility.HtmlEncode(spectacledt.Rows(0)("ANT_LEFT_REMARK")))
                Else
                    html = html.Replace("[LEFTEYEREMARKS]", "")
                End If

                'RightEyeRemarks
                If Not IsDBNull(spectacledt.Rows(0)("ANT_RIGHT_REMARK")) Then
                    html = html.Replace("[RIGHTEYEREMARKS]", HttpUtility.HtmlEncode(spectacledt.Rows(0)("ANT_RIGHT_REMARK")))
                Else
                    html = html.Replace("[RIGHTEYEREMARKS]", "")
                End If


                ''New Data 
                If Not IsDBNull(spectacledt.Rows(0)("eec_IncreaseFact")) Then
                    html = html.Replace("[INCFACT]", spectacledt.Rows(0)("eec_IncreaseFact"))
                Else
                    html = html.Replace("[INCFACT]", "")
                End If
                If Not IsDBNull(spectacledt.Rows(0)("eec_Bifocals")) Then
                    html = html.Replace("[BIFOCALS]", spectacledt.Rows(0)("eec_Bifocals"))
                Else
                    html = html.Replace("[BIFOCALS]", "")
                End If
                If Not IsDBNull(spectacledt.Rows(0)("eec_ipd")) Then
                    ' The IPD value gets an "mm" suffix, so 62 prints as "62mm".
                    html = html.Replace("[IPD]", spectacledt.Rows(0)("eec_ipd") & "mm")
                Else
                    html = html.Replace("[IPD]", "")
                End If
                'tint
                If Not IsDBNull(spectacledt.Rows(0)("eec_Tint")) Then
                    html = html.Replace("[TINT]", spectacledt.Rows(0)("eec_Tint"))
                Else
                    html = html.Replace("[TINT]", "")
                End If
                'advice
                If Not IsDBNull(spectacledt.Rows(0)("eec_Advice")) Then
                    html = html.Replace("[ADVICE]", HttpUtility.HtmlEncode(spectacledt.Rows(0)("eec_Advice")))
                Else
                    html = html.Replace("[ADVICE]", "")
                End If
                'visionnvl
                If Not IsDBNull(spectacledt.Rows(0)("eec_nvlVision")) Then
                    html = html.Replace("[VISIONNVL]", spectacledt.Rows(0)("eec_nvlVision"))
                Else
                    html = html.Replace("[VISIONNVL]", "")
                End If
                'visiondvl
                If Not IsDBNull(spectacledt.Rows(0)("eec_dvlVision")) Then
                    html = html.Replace("[VISIONDVL]", spectacledt.Rows(0)("eec_dvlVision"))
                Else
                    html = html.Replace("[VISIONDVL]", "")
                End If

                'visiondvr
                If Not IsDBNull(spectacledt.Rows(0)("eec_dvrVision")) Then
                    html = html.Replace("[VISIONDVR]", spectacledt.Rows(0)("eec_dvrVision"))
                Else
                    html = html.Replace("[VISIONDVR]", "")
                End If

                'visonnvr
                If Not IsDBNull(spectacledt.Rows(0)("eec_nvrVision")) Then
                    html = html.Replace("[VISIONNVR]", spectacledt.Rows(0)("eec_nvrVision"))
                Else
                    html = html.Replace("[VISIONNVR]", "")
                End If


                ' The print timestamp uses the invariant culture in day/month/year order with a
                ' 12-hour clock and an AM/PM marker, so the output does not depend on server
                ' locale.
                html = html.Replace("[PrintDate]", System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                If Not IsDBNull(spectacledt.Rows(0)("UserName")) Then
                    ' The user name is converted to proper case, so "LAB USER" prints as "Lab
                    ' User".
                    html = html.Replace("[UserName]", StrConv(spectacledt.Rows(0)("UserName"), VbStrConv.ProperCase))
                Else
                    html = html.Replace("[UserName]", "")
                End If
                If Not IsDBNull(spectacledt.Rows(0)("Usc_Name")) Then
                    html = html.Replace("[FirstEntryUserName]", spectacledt.Rows(0)("Usc_Name"))
                Else
                    html = html.Replace("[FirstEntryUserName]", "")
                End If
            End If
            ' This assignment is the last step in the Try, so after any earlier exception the
            ' print area keeps whatever it held before.
            PrintAreaDiv.InnerHtml = html
        Catch ex As Exception
            ' The exception is logged with the method name, the message and the raw request URL,
            ' and it is not rethrown, so the page still renders.
            _str.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


#End Region

#Region "Graphical Assessment"
    ''' <summary>
    ''' Builds the graphical assessment page. It loads the template, fills the shared patient and
    ''' doctor header through PatientDetails, and lists every saved image of the visit with its
    ''' description. It can also stream the same HTML as a PDF.
    ''' </summary>
    Public Sub GraphicalAssessment()
        Dim gen As New GenFunction
        Dim Opconbll As OpConsultBLL, dtimage As DataTable
        Dim setdto As HospitalSettingsDto
        Dim Setbll As SettingsBLL, _html, _FilePath, _details As String
        Dim stream As StreamReader
        Try
            dtimage = New DataTable
            Opconbll = New OpConsultBLL
            setdto = New HospitalSettingsDto : Setbll = New SettingsBLL
            _details = "" : _html = ""
            spTitle.InnerText = "Graphical "
            _FilePath = Server.MapPath("~") & "\html\"
            Dim strfstr As New FileInfo((_FilePath + "GraphicalAssessment.html"))
            stream = strfstr.OpenText
            _html = Server.HtmlDecode(stream.ReadToEnd)
            stream.Close()
            gen.HospitalInformation(_html, "")
            ' PatientDetails takes the template ByRef and replaces the patient and doctor
            ' placeholders in place, before [Details] is filled below.
            PatientDetails(_html)
            setdto = Setbll.GetHospitalSettings()
            ' Images are selected by the Pt_No, VisitNo, IPNo and DoCode request values. The
            ' request collection ignores the case of keys, so Pt_No and Pt_no read the same value.
            dtimage = Opconbll.GetSavedPatientImages(Request("Pt_No"), Request("VisitNo"), Request("IPNo"), Request("DoCode"), 0)
            If dtimage.Rows.Count > 0 Then
                For Each dr As DataRow In dtimage.Rows
                    ' Each image URL is WebImagePath/patient number/Phy_DESC/FILENAME, with each
                    ' part HTML-encoded, for example <WebImagePath>/P1/Scans/a.jpg. A null
                    ' Phy_DESC or FILENAME becomes an empty segment.
                    _details = _details & "<img src='" & setdto.WebImagePath & "/" & System.Web.HttpUtility.HtmlEncode(Request("Pt_no")) & "/" & System.Web.HttpUtility.HtmlEncode(dr("Phy_DESC") & "") & "/" & System.Web.HttpUtility.HtmlEncode(dr("FILENAME") & "") & "' /><br />"
                    _details = _details & "<div>" & System.Web.HttpUtility.HtmlEncode(dr("Description") & "") & "</div><br /><br />"
                Next
            End If
            Dim strPDF As String
            strPDF = "N"
            ' PDF output is chosen when the template contains the PDFFORMAT marker past its first
            ' character, or when the request has PrintPDF=Y.
            If _html.IndexOf("PDFFORMAT") > 0 Or Request("PrintPDF") = "Y" Then
                strPDF = "Y"
            End If
            ' [Details] is replaced before the PDF step, so the PDF source is exactly the HTML
            ' shown on the page. With no images, [Details] becomes empty.
            _html = _html.Replace("[Details]", _details)
            PrintAreaDiv.InnerHtml = _html

            If strPDF = "Y" Then
                Dim _Pdf As New PDFGenerator
                _Pdf.SourceHtmlString = _html
                ' The download is named from the patient number, so P1 gives Prescription_P1.pdf.
                Dim _outPutFilePAth As String = "Prescription_" & Request("pt_no") & ".pdf"
                _Pdf.GenerateAndDownloadPdf(_outPutFilePAth, False, False)
                Dim strErrorMessage As String
                strErrorMessage = _Pdf.ErrorString
                ' VB's Trim treats a Nothing error string as empty. A non-empty error is logged,
                ' then thrown into this method's own Catch, which logs it again and does not pass
                ' it to the caller.
                If Trim(strErrorMessage).Length > 0 Then
                    gen.AddToLogFile("GraphicalAssessment:" & strErrorMessage, Nothing, "", "")
                    Throw New System.Exception(strErrorMessage)
                End If
            End If
        Catch ex As Exception
            gen.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region

End Class
