Imports System.Drawing
Imports System.IO
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.UI
Imports Cylaza.Mediware.PdfGenerator
Imports System.Text
Imports System.Globalization

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
    ''' <summary>
    ''' Builds a physiotherapy note preview by reading an HTML template from the site's html folder,
    ''' filling its placeholders and writing the result into PrintAreaDiv. Doctor and
    ''' requesting-doctor details come from the Docode and ReqDoCode query values. The record and
    ''' diagnoses for PhysioCode become a Diagnosis/Treatment table, and the session results become
    ''' a table grouped by date, with a layout chosen by PhyClose. All generated markup collects in
    ''' one StringBuilder that replaces [Details] at the end. Every step runs inside a single Try,
    ''' so any failure is logged and PrintAreaDiv is never assigned.
    ''' </summary>
    Private Sub LoadPhysiotherapyResult()
        Dim oPhysiotherapyTable As New DataTable
        Dim oPhyDiagnosisTbl As DataTable
        Dim tDiv As String = ""
        Dim oGenFunction As GenFunction
        Dim oHospitalBll As HospitalBLL
        Dim tDataFound As Integer
        Dim oPatientBLL As PatientBLL
        Dim oPhysiotherapyBLL As PhysiotherapyBLL
        Dim oCriteria As Criteria
        Dim oPhysiotherapyResultBuilder As New StringBuilder
        Dim oSettingsBLL As SettingsBLL
        Dim oHospitalSettingsDto As HospitalSettingsDto
        Dim streamReader As StreamReader
        Dim oVitalsBLL As VitalsBLL
        Dim tPhyResult As String = String.Empty
        Dim oPhysiotherapyTable2 As DataTable
        oPhysiotherapyResultBuilder = New StringBuilder
        oHospitalSettingsDto = New HospitalSettingsDto
        oSettingsBLL = New SettingsBLL
        Dim oGenFuntion As New GenFunction
        oVitalsBLL = New VitalsBLL
        oPhysiotherapyTable2 = New DataTable
        oGenFunction = New GenFunction
        oPhysiotherapyBLL = New PhysiotherapyBLL
        Dim oPrimaryDiagnosisBuilder As StringBuilder = New StringBuilder
        Dim oPhyResultTable As New DataTable
        oHospitalBll = New HospitalBLL
        oCriteria = New Criteria
        Dim oCriteria1 = New Criteria
        Dim tDiagNote As String = ""
        oPatientBLL = New PatientBLL
        Dim oPatientTable As New DataTable
        Dim iSessionDataFound As Integer
        Dim iDiagnosisDataFound As Integer
        iSessionDataFound = 0
        iDiagnosisDataFound = 0
        Try
            ' The patient table is used only to decide whether hospital information is written
            ' into the template; it has no other use here.
            oPatientTable = oPatientBLL.GetPatientById(Request("PT_NO"), "", "", "", "")
            oHospitalSettingsDto = oSettingsBLL.GetHospitalSettings()
            spTitle.InnerText = "Physiotherapy Note Preview"
            ' The template path is built from the application root, so PhysiotherapyResult.html
            ' must exist in the html folder beneath it, or OpenText throws and the catch below
            ' logs the error.
            Dim templatePath = String.Concat(Server.MapPath("~"), "\html\")
            Dim fiEmrTemplate As FileInfo
            fiEmrTemplate = New FileInfo(templatePath + "PhysiotherapyResult.html")
            streamReader = fiEmrTemplate.OpenText()
            ' The whole template is HTML-decoded once when it is read, and values are HTML-encoded
            ' only as they are inserted, so template markup renders while database text shows
            ' literally.
            tPhyResult = Server.HtmlDecode(streamReader.ReadToEnd())
            streamReader.Close()
            ' PatientDetails receives the template text before any placeholder replacement in this
            ' method.
            PatientDetails(tPhyResult)
            If oPatientTable.Rows.Count > 0 Then
                oGenFuntion.HospitalInformation(tPhyResult, Request("Mhcode"))
            End If
            Dim dto As DoctorDto = New DoctorDto()
            Dim oDoctorBll As DoctorBLL = New DoctorBLL()
            ' In Visual Basic, comparing a string with Nothing treats Nothing as an empty string,
            ' so a missing or empty Docode both skip the doctor block.
            If Request("Docode") <> Nothing Then
                oCriteria.Add("DoCode", "=", Request("Docode"), "")
                ' Only the first matching doctor is used; if no doctor matches, indexing element 0
                ' throws and the whole preview falls into the catch.
                dto = oDoctorBll.Retrieve(oCriteria)(0)
                tPhyResult = tPhyResult.Replace("[DoctorName]", Server.HtmlEncode(dto.DocName.ToString))
                tPhyResult = tPhyResult.Replace("[DocQualification]", Server.HtmlEncode(dto.DocQualification.ToString))
                tPhyResult = tPhyResult.Replace("[Speciality]", Server.HtmlEncode(dto.Speciality.ToString))
            End If
            If Request("ReqDoCode") <> Nothing Then
                ' A separate Criteria is used so the first doctor's DoCode condition cannot also
                ' apply to the requesting-doctor lookup.
                oCriteria1.Add("DoCode", "=", Request("ReqDoCode"), "")
                dto = oDoctorBll.Retrieve(oCriteria1)(0)
                tPhyResult = tPhyResult.Replace("[RequestDoctorName]", Server.HtmlEncode(dto.DocName.ToString))
                tPhyResult = tPhyResult.Replace("[RequestDocQualification]", Server.HtmlEncode(dto.DocQualification.ToString))
                tPhyResult = tPhyResult.Replace("[RequestSpeciality]", Server.HtmlEncode(dto.Speciality.ToString))
            End If
            oPhysiotherapyResultBuilder.AppendLine("<div>")
            oPhysiotherapyTable = oPhysiotherapyBLL.Physiotherapy(Request("PhysioCode"))


            ' The Diagnosis/Treatment table is written only when the physiotherapy record has at
            ' least one row; otherwise the note goes straight to the session results.
            If oPhysiotherapyTable.Rows.Count > 0 Then
                oPhysiotherapyResultBuilder.AppendLine("<table style='width: 100%;' ><tr>")
                oPhyDiagnosisTbl = oPhysiotherapyBLL.GetPhysioTherapyDiagnosis(Request("PhysioCode"))
                If oPhyDiagnosisTbl IsNot Nothing Then
                    If oPhyDiagnosisTbl.Rows.Count > 0 Then
                        Dim lDiag As String = ""
                        ' Each diagnosis is appended with its remarks in parentheses and followed
                        ' by a comma, including the last one. For example, two rows (Back pain,
                        ' acute) and (Knee strain, null) give "Back pain(acute),Knee strain,".
                        For Each Row As DataRow In oPhyDiagnosisTbl.Rows
                            If Not (IsDBNull(Row("DIAG_DESC"))) Then
                                lDiag = lDiag + Server.HtmlEncode(Row("DIAG_DESC").ToString())

                            End If
                            If Not (IsDBNull(Row("PDC_REMARKS"))) Then
                                lDiag = lDiag + "(" & Server.HtmlEncode(Row("PDC_REMARKS").ToString()) & ")"
                            End If
                            lDiag = lDiag + ","
                        Next
                        oPhysiotherapyResultBuilder.AppendLine("<td style='width:50%;vertical-align: top;white-space:normal;'><div style='width:100%;float: left;'><h3 style='color:#000102 !important;padding-top:4px;padding-bottom:4px;background-color:rgba(224,224,224,0.85);'>Diagnosis</h3><div style='color:black;padding-right:8px;word-break: break-word;;white-space:normal;padding-top:5px;'>" & lDiag & "</div></div></td>")

                    End If

                End If
                tDiv = String.Empty

                ' Only the first record row's TREATMENT is shown; an empty value leaves out the
                ' Treatment cell, so the Diagnosis cell stands alone in the row.
                tDiv = oPhysiotherapyTable(0)("TREATMENT").ToString()
                If tDiv <> "" Then
                    oPhysiotherapyResultBuilder.AppendLine("<td style='width:50%;vertical-align: top;white-space:normal;'><div style='width:100%;float: left;'><h3 style='color:#000102 !important;padding-top:4px;padding-bottom:4px;background-color:rgba(224,224,224,0.85);'>Treatment</h3><div style='color:black;;padding-right:8px;word-break: break-word;;white-space:normal;padding-top:5px;'>" & Server.HtmlEncode(tDiv) & "</div></div></td>")
                End If

                oPhysiotherapyResultBuilder.AppendLine("</tr></table>")
            End If
            Dim oPhysiotherapyTable1 As DataTable
            oPhysiotherapyTable1 = oPhysiotherapyBLL.PhysioTherapyResult(Request("PhysioCode"))
            Dim ocount As Integer
            ' Counts result rows with all four content columns null. When that equals the row
            ' count, the flag adds a "No data available." line after the rows. For example, 3 rows
            ' that are all null give a count of 3, and the flag is set. With zero rows the flag is
            ' also set, but no table is built, so nothing is shown.
            ocount = oPhysiotherapyTable1.Select("SESSIONDESC is null and PDC_DESC is null and SRESULT is null and ADVICE is null").Count
            If oPhysiotherapyTable1.Rows.Count = ocount Then
                iDiagnosisDataFound = 1
            End If
            ' PhyClose = "Y" picks the first layout. It writes a date banner only as its own row
            ' when needed. In the other layout every result row gets a banner row, which is empty
            ' when no banner applies.
            If Request("PhyClose") = "Y" Then

                If oPhysiotherapyTable IsNot Nothing Then
                    If oPhysiotherapyTable1.Rows.Count > 0 Then
                        oPhysiotherapyResultBuilder.AppendLine("<table class='TableData CommonTable' style='width:100%;margin-top:15px;'>")
                        oPhysiotherapyResultBuilder.AppendLine("<tr>")
                        oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%;background-color:rgba(224,224,224,0.85);font-weight: bold;font-size: 14px;padding-top:2px;padding-bottom:2px;padding-left:2px;'>Date</td>")
                        oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%;font-weight: bold;font-size: 14px;padding-top:2px;padding-bottom:2px;background-color:rgba(224,224,224,0.85);'>Procedure</div></td>")
                        oPhysiotherapyResultBuilder.AppendLine("<td style='width:30%;font-weight: bold;font-size: 14px;padding-top:2px;padding-bottom:2px;background-color:rgba(224,224,224,0.85);'>Note</div></td>")
                        oPhysiotherapyResultBuilder.AppendLine("<td style='width:30%;font-weight: bold;font-size: 14px;padding-top:2px;padding-bottom:2px;background-color:rgba(224,224,224,0.85);'>Advice</div></td>")
                        oPhysiotherapyResultBuilder.AppendLine("</tr>")
                        Dim Date2 = ""
                        Dim Date1 = ""
                        Dim sessioncode As Integer = 0
                        ' Date2 holds the previous row's formatted date and sessioncode holds the
                        ' previous row's session code. As a result, only consecutive rows are
                        ' grouped, and a date that appears again later, out of order, gets a
                        ' second banner.
                        For viRow As Integer = 0 To oPhysiotherapyTable1.Rows.Count - 1
                            ' The flag is set when any of the four content columns has a value. It
                            ' then decides whether empty placeholder cells are written to keep the
                            ' columns aligned. A fully empty row gets no cells.
                            If Not ((IsDBNull(oPhysiotherapyTable1(viRow)("PDC_DESC")) = True) And (IsDBNull(oPhysiotherapyTable1(viRow)("SRESULT")) = True) And (IsDBNull(oPhysiotherapyTable1(viRow)("ADVICE")) = True) And (IsDBNull(oPhysiotherapyTable1(viRow)("SESSIONDESC")) = True)) Then
                                iSessionDataFound = 1
                            End If
                            ' PHY_RESULTDATE is cast directly to DateTime, so a null date throws
                            ' and ends the preview through the catch.
                            Date1 = CType(oPhysiotherapyTable1.Rows(viRow)("PHY_RESULTDATE"), DateTime).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                            ' In this layout the banner depends only on PDC_DESC, SRESULT and
                            ' ADVICE, so a row holding just a session description never starts a
                            ' new date banner.
                            If Not ((IsDBNull(oPhysiotherapyTable1(viRow)("PDC_DESC")) = True) And (IsDBNull(oPhysiotherapyTable1(viRow)("SRESULT")) = True) And (IsDBNull(oPhysiotherapyTable1(viRow)("ADVICE")) = True)) Then

                                If Date2 <> Date1 Then
                                    oPhysiotherapyResultBuilder.AppendLine("<tr>")
                                    oPhysiotherapyResultBuilder.AppendLine("<td colspan='4' style='width:20%;background-color:rgba(238,231,231,0.25);'> <h3 style='color:#000000;background:rgba(204,204,204,0.85);display:inline-block;padding: 5px 30px;border-radius: 0px 25px 25px 0px;'>" + CType(oPhysiotherapyTable1.Rows(viRow)("PHY_RESULTDATE"), DateTime).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "</h3></td>")
                                    oPhysiotherapyResultBuilder.AppendLine("</tr>")
                                End If
                            End If

                            oPhysiotherapyResultBuilder.AppendLine("<tr>")
                            If Date2 <> Date1 Then
                                ' And binds tighter than Or, so the condition reduces to a
                                ' non-null SESSIONDESC. On a new date, the Session cell is written
                                ' whenever a description exists, whatever the session code is.
                                If (Not (IsDBNull(oPhysiotherapyTable1(viRow)("sessioncode")) = True) AndAlso oPhysiotherapyTable1(viRow)("sessioncode") <> 0 AndAlso (Not (IsDBNull(oPhysiotherapyTable1(viRow)("SESSIONDESC")) = True)) Or (Not (IsDBNull(oPhysiotherapyTable1(viRow)("SESSIONDESC")) = True))) Then
                                    oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%; colspan='1'>Session: " + Server.HtmlEncode(oPhysiotherapyTable1(viRow)("SESSIONDESC").ToString) + "</td>")
                                Else
                                    If iSessionDataFound = 1 Then
                                        oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%; colspan='1'></td>")
                                    End If

                                End If
                            Else
                                ' On the same date, a Session cell appears only when the code is
                                ' non-null, non-zero and different from the previous row's code,
                                ' and a description exists. Codes 5, 5, 6 on one date give
                                ' Session, blank, Session.
                                If Not (IsDBNull(oPhysiotherapyTable1(viRow)("sessioncode")) = True) AndAlso oPhysiotherapyTable1(viRow)("sessioncode") <> 0 AndAlso sessioncode <> oPhysiotherapyTable1(viRow)("sessioncode") AndAlso (Not (IsDBNull(oPhysiotherapyTable1(viRow)("SESSIONDESC")) = True)) Then
                                    oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%; colspan='1'>Session: " + Server.HtmlEncode(oPhysiotherapyTable1(viRow)("SESSIONDESC").ToString) + "</td>")
                                Else
                                    If iSessionDataFound = 1 Then
                                        oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%; colspan='1'></td>")
                                    End If

                                End If

                            End If
                            ' Each missing content column gets an empty cell only when the row has
                            ' some content, so that the Procedure, Note and Advice columns stay
                            ' under their headers.
                            If (IsDBNull(oPhysiotherapyTable1(viRow)("PDC_DESC")) = False) Then
                                oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%;'>" + Server.HtmlEncode(oPhysiotherapyTable1(viRow)("PDC_DESC").ToString) + "</td>")
                            ElseIf iSessionDataFound = 1 Then
                                oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%;'></td>")
                            End If
                            If (IsDBNull(oPhysiotherapyTable1(viRow)("SRESULT")) = False) Then
                                oPhysiotherapyResultBuilder.AppendLine("<td style='white-space:pre-wrap;width:30%;'>" + Server.HtmlEncode(oPhysiotherapyTable1(viRow)("SRESULT").ToString) + "</td>")
                            ElseIf iSessionDataFound = 1 Then
                                oPhysiotherapyResultBuilder.AppendLine("<td style='width:30%;'></td>")
                            End If
                            If (IsDBNull(oPhysiotherapyTable1(viRow)("ADVICE")) = False) Then
                                oPhysiotherapyResultBuilder.AppendLine("<td style='white-space:pre-wrap;width:30%;'>" + Server.HtmlEncode(oPhysiotherapyTable1(viRow)("ADVICE").ToString) + "</td>")
                            ElseIf iSessionDataFound = 1 Then
                                oPhysiotherapyResultBuilder.AppendLine("<td style='width:30%;'></td>")
                            End If
                            oPhysiotherapyResultBuilder.AppendLine("</tr>")


                            Date2 = CType(oPhysiotherapyTable1.Rows(viRow)("PHY_RESULTDATE"), DateTime).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                            ' Concatenating with an empty string turns a DBNull code into "",
                            ' which Val reads as 0. A null code therefore never matches a later
                            ' non-zero code.
                            sessioncode = Val(oPhysiotherapyTable1.Rows(viRow)("sessioncode") & "")
                            ' The flag is reset for each row because it describes the current row
                            ' only.
                            iSessionDataFound = 0
                        Next

                        ' The message is appended after all result rows. It is reached only when
                        ' rows exist but every one of them is empty.
                        If iDiagnosisDataFound = 1 Then
                            oPhysiotherapyResultBuilder.AppendLine("<td colspan='4' style='text-align:center;'>No data available.</td>")
                        End If
                        oPhysiotherapyResultBuilder.AppendLine("</table>")
                    End If
                End If

            Else

                If oPhysiotherapyTable1 IsNot Nothing AndAlso oPhysiotherapyTable1.Rows.Count > 0 Then
                    oPhysiotherapyResultBuilder.AppendLine("<table class='TableData CommonTable ' style='width:100%;margin-top:15px;'>")
                    oPhysiotherapyResultBuilder.AppendLine("<tr>")
                    oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%;background-color:rgba(224,224,224,0.85);font-weight: bold;font-size: 14px;padding-top:2px;padding-bottom:2px;padding-left:2px;'>Date</td>")
                    oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%;font-weight: bold;font-size: 14px;padding-top:2px;padding-bottom:2px;background-color:rgba(224,224,224,0.85);'>Procedure</div></td>")
                    oPhysiotherapyResultBuilder.AppendLine("<td style='width:30%;font-weight: bold;font-size: 14px;padding-top:2px;padding-bottom:2px;background-color:rgba(224,224,224,0.85);'>Note</div></td>")
                    oPhysiotherapyResultBuilder.AppendLine("<td style='width:30%;font-weight: bold;font-size: 14px;padding-top:2px;padding-bottom:2px;background-color:rgba(224,224,224,0.85);'>Advice</div></td>")
                    oPhysiotherapyResultBuilder.AppendLine("</tr>")
                    Dim Date2 = ""
                    Dim Date1 = ""
                    Dim sessioncode As Integer = 0
                    For viRow As Integer = 0 To oPhysiotherapyTable1.Rows.Count - 1
                        If Not ((IsDBNull(oPhysiotherapyTable1(viRow)("PDC_DESC")) = True) And (IsDBNull(oPhysiotherapyTable1(viRow)("SRESULT")) = True) And (IsDBNull(oPhysiotherapyTable1(viRow)("ADVICE")) = True) And (IsDBNull(oPhysiotherapyTable1(viRow)("SESSIONDESC")) = True)) Then
                            iSessionDataFound = 1
                        End If
                        oPhysiotherapyResultBuilder.AppendLine("<tr>")
                        Date1 = CType(oPhysiotherapyTable1.Rows(viRow)("PHY_RESULTDATE"), DateTime).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                        ' Unlike the closed layout, this banner check also counts SESSIONDESC, so
                        ' a row with only a session description can start a new date group.
                        If Not ((IsDBNull(oPhysiotherapyTable1(viRow)("PDC_DESC")) = True) And (IsDBNull(oPhysiotherapyTable1(viRow)("SRESULT")) = True) And (IsDBNull(oPhysiotherapyTable1(viRow)("ADVICE")) = True) And (IsDBNull(oPhysiotherapyTable1(viRow)("SESSIONDESC")) = True)) Then
                            ' Both branches write the same banner cell with the invariant
                            ' dd/MM/yyyy date, so the output is the same whether or not the date
                            ' is today.
                            If (Date2 <> Date1) Then
                                If (CType(oPhysiotherapyTable1.Rows(viRow)("PHY_RESULTDATE"), DateTime).Equals(Today.Date)) Then
                                    oPhysiotherapyResultBuilder.AppendLine("<td colspan='4' style='background-color:rgba(238,231,231,0.25);'> <h3 style='color:#000000;background:rgba(204,204,204,0.85);display:inline-block;padding: 5px 30px;border-radius: 0px 25px 25px 0px;'>" + CType(oPhysiotherapyTable1.Rows(viRow)("PHY_RESULTDATE"), DateTime).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "</h3></td>")
                                Else
                                    oPhysiotherapyResultBuilder.AppendLine("<td colspan='4' style='background-color:rgba(238,231,231,0.25);'> <h3 style='color:#000000;background:rgba(204,204,204,0.85);display:inline-block;padding: 5px 30px;border-radius: 0px 25px 25px 0px;'>" + CType(oPhysiotherapyTable1.Rows(viRow)("PHY_RESULTDATE"), DateTime).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "</h3></td>")
                                End If
                            End If
                        End If

                        ' The row opened before the banner check is always closed here. Rows
                        ' without a banner therefore add an empty row to the table.
                        oPhysiotherapyResultBuilder.AppendLine("</tr>")
                        oPhysiotherapyResultBuilder.AppendLine("<tr>")
                        If Date2 <> Date1 Then
                            ' In this layout a new date shows the session only when the code is
                            ' non-null and non-zero and a description exists. A description with a
                            ' zero or null code gives a blank cell when the row has content.
                            If Not (IsDBNull(oPhysiotherapyTable1(viRow)("sessioncode")) = True) AndAlso oPhysiotherapyTable1(viRow)("sessioncode") <> 0 AndAlso (Not (IsDBNull(oPhysiotherapyTable1(viRow)("SESSIONDESC")) = True)) Then
                                oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%; colspan='1'>Session: " + Server.HtmlEncode(oPhysiotherapyTable1(viRow)("SESSIONDESC").ToString) + "</td>")
                            Else
                                If iSessionDataFound = 1 Then
                                    oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%; colspan='1'></td>")
                                End If
                            End If
                        Else
                            ' The rule for repeated dates is the same as in the closed layout: a
                            ' changed, non-zero code with a description shows the Session label
                            ' again.
                            If Not (IsDBNull(oPhysiotherapyTable1(viRow)("sessioncode")) = True) AndAlso oPhysiotherapyTable1(viRow)("sessioncode") <> 0 AndAlso sessioncode <> oPhysiotherapyTable1(viRow)("sessioncode") AndAlso (Not (IsDBNull(oPhysiotherapyTable1(viRow)("SESSIONDESC")) = True)) Then
                                oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%; colspan='1'>Session: " + Server.HtmlEncode(oPhysiotherapyTable1(viRow)("SESSIONDESC").ToString) + "</td>")
                            Else
                                If iSessionDataFound = 1 Then
                                    oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%; colspan='1'></td>")
                                End If

                            End If

                        End If
                        ' These cells follow the same placeholder rule as the closed layout, so
                        ' rows with content always have the four columns.
                        If (IsDBNull(oPhysiotherapyTable1(viRow)("PDC_DESC")) = False) Then
                            oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%;'>" + Server.HtmlEncode(oPhysiotherapyTable1(viRow)("PDC_DESC").ToString) + "</td>")
                        ElseIf iSessionDataFound = 1 Then
                            oPhysiotherapyResultBuilder.AppendLine("<td style='width:20%;'></td>")
                        End If
                        If (IsDBNull(oPhysiotherapyTable1(viRow)("SRESULT")) = False) Then
                            oPhysiotherapyResultBuilder.AppendLine("<td style='white-space:pre-wrap;width:30%;'>" + Server.HtmlEncode(oPhysiotherapyTable1(viRow)("SRESULT").ToString) + "</td>")
                        ElseIf iSessionDataFound = 1 Then
                            oPhysiotherapyResultBuilder.AppendLine("<td style='width:30%;'></td>")
                        End If
                        If (IsDBNull(oPhysiotherapyTable1(viRow)("ADVICE")) = False) Then
                            oPhysiotherapyResultBuilder.AppendLine("<td style='white-space:pre-wrap;width:30%;'>" + Server.HtmlEncode(oPhysiotherapyTable1(viRow)("ADVICE").ToString) + "</td>")
                        ElseIf iSessionDataFound = 1 Then
                            oPhysiotherapyResultBuilder.AppendLine("<td style='width:30%;'></td>")
                        End If
                        oPhysiotherapyResultBuilder.AppendLine("</tr>")
                        Date2 = CType(oPhysiotherapyTable1.Rows(viRow)("PHY_RESULTDATE"), DateTime).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                        ' The previous code is stored the same way as in the closed layout, with
                        ' null read as 0, for the comparison on the next row.
                        sessioncode = Val(oPhysiotherapyTable1.Rows(viRow)("sessioncode") & "")

                        iSessionDataFound = 0
                    Next
                    If iDiagnosisDataFound = 1 Then
                        oPhysiotherapyResultBuilder.AppendLine("<td colspan='4' style='text-align:center;'>No data available.</td>")
                    End If
                    oPhysiotherapyResultBuilder.AppendLine("</table>")
                End If

            End If

            ' The record rows are discarded once both tables have been built.
            oPhysiotherapyTable.Clear()

            ' All generated markup replaces [Details] in one step, after the doctor and hospital
            ' placeholders have been filled.
            tPhyResult = tPhyResult.Replace("[Details]", oPhysiotherapyResultBuilder.ToString)
            oPhysiotherapyResultBuilder.Clear()
            PrintAreaDiv.InnerHtml = tPhyResult
        Catch ex As Exception
            ' The log entry records the method name, the message and the raw URL. The exception is
            ' not rethrown, so the page still renders, but without the preview content.
            oGenFuntion.AddToLogFile("Method : " + Reflection.MethodInfo.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
