Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO

Imports System.Text
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports Cylaza.Sysatro.PdfGenerator

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Builds an investigation slip by loading an HTML template, filling its bracketed placeholders
    ''' with hospital, patient, doctor, visit, signature, investigation, diagnosis and prescription
    ''' content, and then either e-mailing it as a PDF or showing it in PrintAreaDiv, with an
    ''' optional PDF download. Request fields steer every branch: Callfrom picks the inpatient or
    ''' outpatient path, Type filters investigations, IncludeDiag and IncludePresc add sections, and
    ''' Email switches to mailing. Each section is built in the shared StringBuilder sb, substituted
    ''' into PrintHTML, then cleared before the next section reuses it. Any exception is logged and
    ''' swallowed, so the page still renders with whatever had been assigned.
    ''' </summary>
    Private Sub LoadInvestigationDetails()
        Dim oInvestigationBLL As New InvestigationBLL
        Dim otable As New DataTable
        Dim sHTML As String = ""
        Dim SQLSEARCHSTR As String = ""

        Dim sb As New StringBuilder
        Dim GenFxn As New GenFunction
        sb.Append("")
        Dim iSno As Integer = 0
        ' PdfFormat stays "N" unless the outpatient path finds the text PDFFORMAT in the template;
        ' it decides whether the download step at the end runs.
        Dim PdfFormat As String = "N"
        Try
            ' Callfrom "IP" means the discharge path throughout: it sets the title, the admission
            ' date and the discharge investigation source. Any other value, including a missing
            ' one, takes the outpatient path.
            If Request("Callfrom") = "IP" Then
                spTitle.InnerText = "Discharge Investigations"
            Else
                spTitle.InnerText = "OP Investigation"
            End If
            ' The template is read from html\InvestigationSlip.html under the application root and
            ' HTML-decoded in full, so encoded entities become real characters before placeholders
            ' are replaced; if the file is missing, the open throws and control goes to the Catch
            ' with nothing shown.
            Dim sPath As String = Server.MapPath("~") & "\html\"
            Dim HtmlFile As New FileInfo(sPath & "InvestigationSlip.html")
            Dim PrintHTML As String
            Dim PrintFile As StreamReader

            PrintFile = HtmlFile.OpenText()


            PrintHTML = Server.HtmlDecode(PrintFile.ReadToEnd())
            PrintFile.Close()


            ' All token filling uses String.Replace, which substitutes every occurrence
            ' case-sensitively and leaves tokens that are never filled in the printed text.
            ' HospitalInformation and PatientDetails are handed PrintHTML before the
            ' visit-specific tokens below are filled.
            GenFxn.HospitalInformation(PrintHTML)
            PatientDetails(PrintHTML)
            Dim OOpConsultDto As New Cylaza.Sysatro.CAS.Core.OpConsultDto
            Dim OOpConsultBLL As New OpConsultBLL()
            Dim oIPConsultBLL As New IPConsultBLL
            Dim oDoctorDto As New DoctorDto
            Dim oDoctorBLL As New DoctorBLL
            Dim Criteria As New Criteria
            ' The inpatient path fills only the visit-date caption and value, from the first
            ' admission row's IPD_DATE, formatted as day/month/year with a 12-hour time and AM/PM
            ' marker. Doctor, consult-type, insurance and OPD tokens are not filled on this path,
            ' and with no admission row even the date tokens stay.
            If (Request("Callfrom") = "IP") Then

                Dim AdmitDate As DateTime
                Dim dtAdmitdetails As DataTable = oIPConsultBLL.Get_IPAdmissDetails(Request("IPNo"))
                Dim AdmitDateTime As String
                If Not dtAdmitdetails Is Nothing AndAlso dtAdmitdetails.Rows.Count > 0 Then
                    AdmitDate = CDate(dtAdmitdetails.Rows(0)("IPD_DATE"))
                    AdmitDateTime = AdmitDate.ToString("dd/MM/yyyy hh:mm:ss tt")
                    PrintHTML = PrintHTML.Replace("[capVisitDate]", "Admit Date")
                    PrintHTML = PrintHTML.Replace("[DoVisit]", AdmitDateTime)

                End If
            Else
                ' The outpatient path loads the consultation by OpnKey mainly to learn its doctor
                ' code and VisitSlNo; the doctor name, qualification, speciality and registration
                ' printed come from the first record Retrieve returns for that code.
                OOpConsultDto = OOpConsultBLL.GetOpConsultation(CLng(Request("OpnKey")))
                Criteria.Add("DoCode", "=", OOpConsultDto.DoctorCode, "")
                oDoctorDto = oDoctorBLL.Retrieve(Criteria)(0)
                PrintHTML = PrintHTML.Replace("[DoctorName]", HtmlText(oDoctorDto.DocName.ToString()))
                PrintHTML = PrintHTML.Replace("[DocQualification]", HtmlText(oDoctorDto.DocQualification.ToString()))
                PrintHTML = PrintHTML.Replace("[Speciality]", HtmlText(oDoctorDto.Speciality.ToString()))
                PrintHTML = PrintHTML.Replace("[capVisitDate]", "Visit Date")
                ' Invariant culture keeps the date separators as slashes whatever the server
                ' culture, since "/" in a custom format otherwise takes the current culture's
                ' separator.
                PrintHTML = PrintHTML.Replace("[DoVisit]", OOpConsultDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                PrintHTML = PrintHTML.Replace("[REGISTRATION]", HtmlText(oDoctorDto.DocRegNo.ToString()))
                Dim DrSettingsbll As New SettingsBLL()
                Dim DrSettingsdto As New DoctorSettingsDto
                ' Display settings come from the DoCode request value, not from the consultation's
                ' doctor code used above. When HidePrescHospitalHead is "Y", [DispHospHead] gets
                ' "0" and RunScript is given jQuery that hides tblHospHeader; otherwise the token
                ' is emptied.
                DrSettingsdto = DrSettingsbll.GetDoctorSettings(Request("DoCode"))
                If (DrSettingsdto.HidePrescHospitalHead = "Y") Then
                    PrintHTML = PrintHTML.Replace("[DispHospHead]", "0")
                    RunScript("$('#tblHospHeader').hide();", True)
                Else
                    PrintHTML = PrintHTML.Replace("[DispHospHead]", "")
                End If

                ' An empty consult type or OPD number blanks its token, so the bracketed text
                ' never reaches the print.
                If Not DrSettingsdto.DrConsultType = "" Then
                    PrintHTML = PrintHTML.Replace("[ConsultType]", DrSettingsdto.DrConsultType)
                Else
                    PrintHTML = PrintHTML.Replace("[ConsultType]", "")
                End If
                If Not DrSettingsdto.DirectOPDNumber = "" Then
                    PrintHTML = PrintHTML.Replace("[OPDNumber]", DrSettingsdto.DirectOPDNumber)
                Else
                    PrintHTML = PrintHTML.Replace("[OPDNumber]", "")
                End If
                ' IndexOf returns 0 for a match at the very start, so this turns on the download
                ' only when PDFFORMAT appears past the template's first character.
                If (PrintHTML.IndexOf("PDFFORMAT") > 0) Then
                    PdfFormat = "Y"
                End If
                ' The consultation is reloaded by visit serial number, patient number and DoCode.
                ' This second record replaces the first, and every later read of OOpConsultDto
                ' (OpnKey, insurance, other investigations, other diagnosis, advices, visit date
                ' for mail) uses it.
                OOpConsultDto = OOpConsultBLL.GetOpConsultation(OOpConsultDto.VisitSlNo, Request("PT_NO"), Request("DoCode"))

                ' The insurance name prints only when the consultation has an insurance serial
                ' number and the looked-up record has a nonempty name; either gap blanks the
                ' [Insurance] token.
                If OOpConsultDto.InsuranceSlNo.Length > 0 Then
                    Dim InsuranceBLL As New InsuranceBLL()
                    Dim InsuranceDto As New InsuranceDto()
                    InsuranceDto = InsuranceBLL.GetInsurancesByInsSlNo(OOpConsultDto.InsuranceSlNo)

                    If InsuranceDto.InsuranceName.Length > 0 Then
                        PrintHTML = PrintHTML.Replace("[Insurance]", HtmlText(InsuranceDto.InsuranceName.Trim()))
                    Else
                        PrintHTML = PrintHTML.Replace("[Insurance]", "")
                    End If
                Else
                    PrintHTML = PrintHTML.Replace("[Insurance]", "")
                End If
            End If

            Dim DrSignImage As System.Web.UI.HtmlControls.HtmlImage
            Dim stringWriter As System.IO.StringWriter = New System.IO.StringWriter
            Dim htmlWriter As New HtmlTextWriter(stringWriter)
            otable.Clear()
            Dim oDts As New DataTable
            Dim oDoctorBLL1 As New DoctorBLL
            Dim bytes1 As [Byte]()
            Dim sbSignature As New System.Text.StringBuilder
            ' The signature comes from the first row's SIG column for the DoCode doctor. It is
            ' embedded only when the value is non-null, nonempty and passes IsValidImage;
            ' otherwise [Signature] is replaced with an empty string.
            oDts = oDoctorBLL1.GetDoctorSignature(Request("DoCode"))

            If oDts.Rows.Count > 0 AndAlso Not IsDBNull(oDts.Rows(0)("SIG")) AndAlso CType(oDts.Rows(0)("SIG"), Byte()).Length > 0 Then

                bytes1 = CType(oDts.Rows(0)("SIG"), Byte())

                If IsValidImage(bytes1) Then
                    Dim ms As New System.IO.MemoryStream(bytes1)
                    DrSignImage = New System.Web.UI.HtmlControls.HtmlImage()
                    ' The bytes become a base64 data URI inside an img tag, so the image travels
                    ' within the HTML string itself and needs no separate file for either the
                    ' browser or the PDF generator; the URI is labeled PNG whatever format was
                    ' stored.
                    Dim strPath As String = "data:image/png;base64," & Convert.ToBase64String(ms.ToArray(), _
                                                 0, ms.ToArray().Length)

                    sbSignature.AppendLine("<img src='" + strPath + "'/>")

                End If
            End If
            PrintHTML = PrintHTML.Replace("[Signature]", sbSignature.ToString())
            ' The inpatient list comes from discharge investigations by IPNo and DoCode. The
            ' outpatient list uses the reloaded consultation's OpnKey with all investigation
            ' types, so filtering by type happens below on the DataTable.
            If (Request("Callfrom") = "IP") Then
                otable = oInvestigationBLL.LoadDischargeInvgst(Request("IPNo"), Request("DoCode"))

            Else
                otable = oInvestigationBLL.LoadInvestigations(OOpConsultDto.OpnKey, InvestigationDto.InvestigationType.All, Request("DoCode"))
            End If

            ' Type "All" gives an empty filter, which DataTable.Select treats as no filter; any
            ' other value is placed inside an IN list, so Type=1,3 yields "Type in (1,3)". Rows
            ' are sorted by Group so rows of one group sit together.
            If Request("Type") = "All" Then
                SQLSEARCHSTR = ""
            Else
                SQLSEARCHSTR = "Type in (" & Request("Type") & ")"
            End If

            ' The header row is written only when the filtered set is nonempty; the same filter
            ' and sort run again to drive the loop.
            If otable.Select(SQLSEARCHSTR, "Group Asc").Length > 0 Then

                sb.AppendLine("<table class='' style='width:100%;color:black;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<th class='TableHead' align='left' style='width:2%;' >Sl#</th>")
                sb.AppendLine("<th class='TableHead' align='left' style='width:43%;' >Description</th>")
                sb.AppendLine("<th class='TableHead' align='left' style='width:10%;'  >CPT Code</th>")
                sb.AppendLine("<th class='TableHead' align='left' style='width:10%;'  >Quantity</th>")
                sb.AppendLine("<th class='TableHead' align='left' style='width:35%;'  >Remarks</th>")
                sb.AppendLine("</tr>")
            End If
            ' sPGroup holds the last group captioned, and a blue caption row is emitted each time
            ' the sorted Group value changes, so groups A, A, B get captions before the first and
            ' third items. Because sPGroup starts empty, a first group whose name is empty gets no
            ' caption.
            Dim sGroup As String = ""
            Dim sPGroup As String = ""
            For Each dr As DataRow In otable.Select(SQLSEARCHSTR, "Group Asc")
                sGroup = dr("Group")

                If sGroup <> sPGroup Then
                    sPGroup = sGroup
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td class='TableData' style='color:#0063C7;font-weight:bold;' colspan='4' >" & HtmlText(sGroup) & "</td>")
                    sb.AppendLine("</tr>")
                End If

                ' iSno numbers items continuously across groups; caption rows are not counted.
                iSno += 1
                sb.AppendLine("<tr>")
                sb.AppendLine("<td class='TableData' style='vertical-align: top;'>" & iSno & "</td>")
                ' A nonempty FutureDate appends a red "(Requested for …)" note after the
                ' proper-cased description.
                If Not IsDBNull(dr("FutureDate")) AndAlso dr("FutureDate") <> "" Then
                    sb.AppendLine("<td class='TableData' style='white-space: pre-wrap;vertical-align: top;'>" & HtmlText(StrConv(dr("Description"), VbStrConv.ProperCase)) & "<span style='color:red;'>(Requested for " & HtmlText(dr("FutureDate")) & ")</span>" & " </td>")
                Else
                    sb.AppendLine("<td class='TableData' style='white-space: pre-wrap;vertical-align: top;'>" + HtmlText(StrConv(dr("Description"), VbStrConv.ProperCase)) + " </td>")
                End If
                sb.AppendLine("<td class='TableData' style='white-space: pre-wrap;vertical-align: top;'>" & HtmlText(dr("CPT").ToString()) & " </td>")
                ' Null quantity and remarks print as empty cells rather than failing on DBNull.
                sb.AppendLine("<td class='TableData' style='text-align:right;vertical-align: top;' >" & HtmlText(IIf(IsDBNull(dr("Qty")), "", dr("Qty"))) & "</td>")
                sb.AppendLine("<td  class='TableData'><span Style='white-space: pre-wrap; word-break: break-word;vertical-align: top;' >" & HtmlText(IIf(IsDBNull(dr("Remarks")), "", dr("Remarks"))) & "</span></td>")
                sb.AppendLine("</tr>")
            Next
            sb.AppendLine("</table>")

            ' Free-text other investigations follow the table. CRLF pairs are replaced before lone
            ' CR and LF, so "a" CRLF "b" becomes "a<br />b" with one break, not two.
            If OOpConsultDto.OtherInvgst.Trim() <> "" Then
                sb.AppendLine("<table class='TableData' style='width:100%;'>")
                sb.AppendLine("<tr>")
                sb.AppendLine("<td class='TableData' style='white-space: pre-wrap;vertical-align: top;'>" + HtmlText(OOpConsultDto.OtherInvgst.ToString()).Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />") + " </td>")
                sb.AppendLine("</tr>")
                sb.AppendLine("</table>")
            End If

            ' sb is cleared right after so the diagnosis section starts from empty.
            PrintHTML = PrintHTML.Replace("[Details]", sb.ToString())
            sb.Clear()


            ' Diagnoses are added only when IncludeDiag converts to True and OpnKey is nonzero;
            ' with IncludeDiag set but OpnKey 0, sb is still empty and the [Diagnosis] token
            ' becomes blank.
            If CBool(Request("IncludeDiag")) = True Then
                Dim oDiagnosisBLL As New DiagnosisBLL
                Dim othName As Boolean = False
                Dim otherDiagnosis As Boolean = False

                If Request("OpnKey") <> 0 Then
                    otable = oDiagnosisBLL.LoadDiagnosis(Request("PT_NO"), CLng(Request("OpnKey")))

                    ' The diagnosis table and its grey heading open only when coded rows exist.
                    ' otherDiagnosis records that, so the free-text block below knows whether it
                    ' must open the table itself.
                    If otable.Rows.Count > 0 Then
                        otherDiagnosis = True
                        sb.AppendLine(" <table class='TableData' style='width:100%;' cellspacing='0' cellpadding='5'>")
                        sb.AppendLine("<tr ><td  class='EMRPrescDiagnosis' colspan='2' style='color: #000; background-color: #DDDDDD; height: 25px; margin-bottom: 5px;font-weight: bold;'>Diagnosis</td></tr>")
                    End If
                    ' Rows are sorted by ICD_LEVEL. Every level-1 row is labeled Principal
                    ' Diagnosis, only the first level-2 row gets Secondary Diagnosis because
                    ' othName blocks repeats, and all other rows get a blank label cell, so two
                    ' secondaries print as one labeled row then an unlabeled one.
                    For Each drDiagnosis As DataRow In otable.Select("", "ICD_LEVEL")
                        sb.AppendLine("    <tr>")

                        If drDiagnosis("ICD_LEVEL") = 2 And othName = False Then
                            othName = True
                            sb.AppendLine("   <td style='width:130px;' >Secondary Diagnosis </td>")
                        ElseIf drDiagnosis("ICD_LEVEL") = 1 Then
                            sb.AppendLine("   <td style='width:130px;'>Principal Diagnosis </td>")
                        Else
                            sb.AppendLine("   <td>&nbsp;</td>")
                        End If

                        ' ICD_TYPE 1 rows start their text cell with Chr(149); other rows start
                        ' with a space. The line below closes the cell and row after the bold code
                        ' and description.
                        If drDiagnosis("ICD_TYPE") = 1 Then
                            sb.AppendLine("<td style='white-space: normal;word-break: break-word;'>" + Chr(149))
                        Else
                            sb.AppendLine("<td style='white-space: normal;word-break: break-word;'> ")
                        End If

                        sb.AppendLine("<b>" & HtmlText(drDiagnosis("ICD_CODE")) & "</b> - " & HtmlText(drDiagnosis("ICD_DESC")) & "</td></tr>")

                    Next
                    ' Comparing a String with Nothing uses VB string equality, where Nothing
                    ' equals "", so an empty OtherDiagnosis counts as absent too. Its LF
                    ' characters become breaks.
                    If (OOpConsultDto.OtherDiagnosis <> Nothing) Then
                        If (otherDiagnosis = False) Then


                            sb.AppendLine(" <table class='TableData' style='width:100%;' cellspacing='0' cellpadding='5'>")
                        End If

                        sb.AppendLine("<tr>")
                        sb.AppendLine("   <td style='width:130px;' >Other Diagnosis </td>")
                        sb.AppendLine("<td style='white-space: pre-wrap;word-break: break-word;line-height:17px;'>" + HtmlText(OOpConsultDto.OtherDiagnosis.ToString()).Replace(vbLf, "<br/>") + "</td>")
                        sb.AppendLine("</tr>")
                    End If
                    ' The table is closed under the same condition that opened it: coded rows, or
                    ' other-diagnosis text.
                    If otable.Rows.Count > 0 Or OOpConsultDto.OtherDiagnosis <> Nothing Then
                        sb.AppendLine("</table>")
                    End If
                End If
                PrintHTML = PrintHTML.Replace("[Diagnosis]", sb.ToString())

            Else
                PrintHTML = PrintHTML.Replace("[Diagnosis]", "")
            End If

            sb.Clear()
            ' The template comment marker <!--[Uppercase=Y]--> switches medicine names from proper
            ' case to upper case in the name branches that offer both.
            Dim IsWordFormat As Boolean = False
            If PrintHTML.Contains("<!--[Uppercase=Y]-->") Then
                IsWordFormat = True
            End If
            ' Prescriptions load by the OpnKey request value with ExtMedPresc "N", multi-dosage
            ' rows by the consultation's OpnKey, and iSno restarts at 0 for this table.
            If CBool(Request("IncludePresc")) = True Then
                Dim sTotalQty As String = ""
                Dim sPeriod As String = ""
                Dim ExtMedPresc As String = "N"
                Dim discharMedicine As String = ""
                Dim oPrescriptionBLL As New PrescriptionBLL
                Dim Hospset As New HospitalSettingsDto
                Dim Hospsetbll As New SettingsBLL()
                Dim oMultiDosage As DataTable
                Hospset = Hospsetbll.GetHospitalSettings()
                otable = oPrescriptionBLL.LoadPrescription(Val(Request("OpnKey")), ExtMedPresc)
                oMultiDosage = oPrescriptionBLL.LoadMultiDosage(OOpConsultDto.OpnKey, "", ExtMedPresc)
                iSno = 0
                Dim iDosage As Double = 0
                If (otable.Rows.Count > 0) Then
                    ' [ErxRefNo] takes the first prescription row's ERXREFNO and is filled only
                    ' when rows exist.
                    PrintHTML = PrintHTML.Replace("[ErxRefNo]", HtmlText(otable.Rows(0)("ERXREFNO").ToString()))
                    sb.AppendLine("<table class='TableData tblOppresc' style='width:100%;' cellspacing='0' cellpadding='1'>")
                    sb.AppendLine("<tr>")

                    sb.AppendLine("<th class='TableHead EMRPrescSlno' align='left' style='width:5%;' >Sl#</th>")
                    If (Hospset.chkGenericnameonly = True) Then
                        sb.AppendLine("<th class='TableHead EMRPrescMed' align='left'  style='width:25%;' >Generic Name</th>")
                    Else
                        sb.AppendLine("<th class='TableHead EMRPrescMed' align='left'  style='width:25%;' >Medicine</th>")
                    End If
                    ' HideUOMPrint "Y" drops the Strength, Dosage and UOM columns; each row below
                    ' checks the same flag so header and cells stay aligned.
                    If Request("HideUOMPrint") = "Y" Then

                    Else
                        sb.AppendLine("<th class='TableHead EMRPrescStrength' align='left' nowrap style='width:8%;' >Strength</th>")
                        sb.AppendLine("<th class='TableHead EMRPrescDosage' align='left'  style='width:8%;' >Dosage</th>")
                        sb.AppendLine("<th class='TableHead EMRPrescUOM' align='left' style='width:8%;' >UOM</th>")
                    End If
                    sb.AppendLine("<th class='TableHead EMRPrescFreq' align='left' style='width:10%;' >Frequency</th>")
                    sb.AppendLine("<th class='TableHead EMRPrescRoute' align='left' style='width:10%;'  >Route</th>")
                    sb.AppendLine("<th class='TableHead EMRPrescPeriod' align='left' style='width:8%;'  >Period</th>")
                    sb.AppendLine("<th class='TableHead EMRPrescRemarks' align='left' style='width:10%;'  >Remarks</th>")
                    sb.AppendLine("<th class='TableHead EMRPrescQty' align='right' style='width:8%;'  >Total Qty</th>")
                    sb.AppendLine("</tr>")


                    For Each dr As DataRow In otable.Rows
                        iSno = iSno + 1

                        ' Val turns non-numeric Dosage text into 0. Later, "iDosage <> Nothing"
                        ' compares a Double with 0, so a zero dosage prints as an empty cell.
                        If Not IsDBNull(dr("Dosage")) Then
                            iDosage = Val(dr("Dosage"))
                        Else
                            iDosage = 0
                        End If
                        ' Discharge medicines get a labeled note after the name, and external
                        ' medicines get a red E beside the serial number.
                        If dr("DISCMEDICINE") = "Y" Then
                            discharMedicine = "<label class='ClsPrescdisMedicine'>(Discharge medicine)</label>"
                        Else
                            discharMedicine = ""
                        End If
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td class='TableData EMRPrescSlno'>" & iSno & IIf(dr("ExternalMedicine") = "Y", "<span style='color:red;text-align:right;font-weight:bold;'> E </span>", "") & "</td>")
                        ' Name column precedence: BrandOnlyinPrint "Y" prints the brand only;
                        ' otherwise the generic-only setting prints the generic only, always
                        ' proper case; otherwise CheckMedGen prints generic with brand in
                        ' parentheses; otherwise brand with generic in parentheses.
                        If Request("BrandOnlyinPrint") = "Y" Then
                            If (IsWordFormat = True) Then
                                sb.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;align:left;'><label class='EMRPrescBrand'>" & HtmlText(StrConv(dr("MedicineName"), VbStrConv.Uppercase)) & "</label>" & discharMedicine & "</td>")
                            Else
                                sb.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;align:left;'><label class='EMRPrescBrand'>" & HtmlText(StrConv(dr("MedicineName"), VbStrConv.ProperCase)) & "</label>" & discharMedicine & "</td>")
                            End If
                        ElseIf Hospset.chkGenericnameonly = True Then
                            sb.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;align:left;'><label class='EMRPrescGeneric'>" & HtmlText(StrConv(dr("GenericName"), VbStrConv.ProperCase)) & "</label>" & discharMedicine & "</td>")

                        ElseIf Hospset.CheckMedGen = True Then
                            If (IsWordFormat = True) Then
                                sb.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;'><label class='EMRPrescGeneric'>" & HtmlText(StrConv(dr("GenericName"), VbStrConv.Uppercase)) & "</label><label class='EMRPrescBrand'> (" & HtmlText(StrConv(dr("MedicineName"), VbStrConv.Uppercase)) & ")</label>" & discharMedicine & "</td>")
                            Else
                                sb.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;'><label class='EMRPrescGeneric'>" & HtmlText(StrConv(dr("GenericName"), VbStrConv.ProperCase)) & "</label><label class='EMRPrescBrand'> (" & HtmlText(StrConv(dr("MedicineName"), VbStrConv.ProperCase)) & ")</label>" & discharMedicine & "</td>")
                            End If
                        Else
                            If (IsWordFormat = True) Then
                                sb.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;'><label class='EMRPrescBrand'>" & HtmlText(StrConv(dr("MedicineName"), VbStrConv.Uppercase)) & "</label><label class='EMRPrescGeneric'> (" & HtmlText(StrConv(dr("GenericName"), VbStrConv.Uppercase)) & ")</label>" & discharMedicine & "</td>")
                            Else
                                sb.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;'><label class='EMRPrescBrand'>" & HtmlText(StrConv(dr("MedicineName"), VbStrConv.ProperCase)) & "</label><label class='EMRPrescGeneric'> (" & HtmlText(StrConv(dr("GenericName"), VbStrConv.ProperCase)) & ")</label>" & discharMedicine & "</td>")
                            End If
                        End If
                        If Request("HideUOMPrint") = "Y" Then

                        Else
                            sb.AppendLine("<td class='TableData EMRPrescStrength'>" & HtmlText(IIf(IsDBNull(dr("Strength")), "", dr("Strength"))) & "</td>")
                        End If
                        ' Rows flagged MultipleFreq "true" build the Dosage and Frequency cells
                        ' from matching multi-dosage rows. External medicines match on ExtMedCode;
                        ' others match on ItemCode plus VSNORDER equal to the row's itemslno, each
                        ' value quoted into the filter string.
                        If Not IsDBNull(dr("MultipleFreq")) AndAlso dr("MultipleFreq") = "true" Then
                            Dim oDosageRows() As DataRow
                            If (Not IsDBNull(dr("ExternalMedicine"))) AndAlso (dr("ExternalMedicine") = "Y") Then
                                oDosageRows = oMultiDosage.Select("ExtMedCode='" & dr("ExternalMedicineCode") & "'", "")
                            Else
                                oDosageRows = oMultiDosage.Select("ItemCode='" & dr("ItemCode") & "'  AND VSNORDER='" & dr("itemslno") & "'", "")
                            End If

                            Dim sUOM As String = ""
                            Dim sDosage As String = ""
                            Dim isValidQty As Boolean = True
                            Dim DosageQtyZero As Boolean = False
                            If Not oDosageRows Is Nothing Then
                                Dim iRow As Integer = 0
                                Dim sDosageType As String = ""
                                ' Each dosage row adds one line to the frequency cell: column 7,
                                ' column 4, a letter from column 8 (Days D, Months M, Hours H,
                                ' Weeks W, anything else none), and column 12 in parentheses when
                                ' not null. Column 3 adds one line to the dosage cell.
                                For Each DRDosage As DataRow In oDosageRows
                                    sDosageType = ""
                                    If DRDosage(8) = "Days" Then
                                        sDosageType = "D"
                                    ElseIf DRDosage(8) = "Months" Then
                                        sDosageType = "M"
                                    ElseIf DRDosage(8) = "Hours" Then
                                        sDosageType = "H"
                                    ElseIf DRDosage(8) = "Weeks" Then
                                        sDosageType = "W"
                                    End If

                                    If iRow = 0 Then
                                        sUOM = HtmlText(DRDosage(7)) & " " & HtmlText(DRDosage(4)) & "  " & sDosageType
                                        If (Not IsDBNull(DRDosage(12))) Then
                                            sUOM = sUOM & " (" & HtmlText(DRDosage(12)) & ")" & "<br />"
                                        Else
                                            sUOM = sUOM & "<br />"
                                        End If

                                    Else
                                        sUOM = sUOM & HtmlText(DRDosage(7)) & "  " & HtmlText(DRDosage(4)) & "  " & sDosageType
                                        If (Not IsDBNull(DRDosage(12))) Then
                                            sUOM = sUOM & " (" & HtmlText(DRDosage(12)) & ")" & "<br />"
                                        Else
                                            sUOM = sUOM & "<br />"
                                        End If
                                    End If
                                    iRow = iRow + 1

                                    ' isValidQty ends True when at least one dosage row has Val of
                                    ' column 3 above 0, because DosageQtyZero latches on the first
                                    ' positive value. Quantities 0, 2, 0 give True, and 0, 0 give
                                    ' False. With no matching rows it keeps its initial True and
                                    ' the dosage cell is empty.
                                    If Val(DRDosage(3)) > 0 Then
                                        isValidQty = True
                                        DosageQtyZero = True
                                    ElseIf DosageQtyZero = True Then
                                        isValidQty = True
                                    Else
                                        isValidQty = False
                                    End If
                                    sDosage = sDosage & HtmlText(DRDosage(3)) & "<br />"
                                Next

                            End If
                            If Request("HideUOMPrint") = "Y" Then

                            Else
                                ' With a positive quantity the per-row dosage lines print;
                                ' otherwise the prescription row's single Dosage value is used,
                                ' blank when it is 0.
                                If (isValidQty = True) Then
                                    sb.AppendLine("<td class='TableData EMRPrescDosage'>" & sDosage & "</td>")
                                    If Not IsDBNull(dr("UOM")) Then
                                        sb.AppendLine("<td class='TableData EMRPrescUOM'>" & HtmlText(StrConv(dr("UOM"), VbStrConv.ProperCase)) & "</td>")
                                    Else
                                        sb.AppendLine("<td class='TableData EMRPrescUOM'></td>")
                                    End If
                                Else

                                    If iDosage <> Nothing Then
                                        sb.AppendLine("<td class='TableData EMRPrescDosage'>" & iDosage & "</td>")
                                    Else
                                        sb.AppendLine("<td class='TableData EMRPrescDosage'></td>")
                                    End If

                                    sb.AppendLine("<td class='TableData'>" & HtmlText(StrConv(IIf(IsDBNull(dr("UOM")), "", dr("UOM")), VbStrConv.ProperCase)) & "</td>")
                                End If
                            End If
                            ' Multi-frequency rows always print the built lines in the frequency
                            ' column, even when HideUOMPrint hides dosage and UOM.
                            sb.AppendLine("<td class='TableData EMRPrescFreq'>" & sUOM & "</td>")
                        Else
                            If Request("HideUOMPrint") = "Y" Then

                            Else
                                If iDosage <> Nothing Then
                                    sb.AppendLine("<td class='TableData EMRPrescDosage'>" & iDosage & "</td>")
                                Else
                                    sb.AppendLine("<td class='TableData EMRPrescDosage'></td>")
                                End If
                                If Not IsDBNull(dr("UOM")) Then
                                    sb.AppendLine("<td class='TableData EMRPrescUOM'>" & HtmlText(StrConv(dr("UOM"), VbStrConv.ProperCase)) & "</td>")

                                Else
                                    sb.AppendLine("<td class='TableData EMRPrescUOM'></td>")
                                End If
                            End If

                            ' Single-frequency rows print the Frequency column as stored, empty
                            ' when null.
                            sb.AppendLine("<td class='TableData EMRPrescFreq'>" & HtmlText(IIf(IsDBNull(dr("Frequency")), "", dr("Frequency"))) & "</td>")
                        End If

                        sb.AppendLine("<td class='TableData EMRPrescRoute'>" & HtmlText(IIf(IsDBNull(dr("Route")), "", dr("Route"))) & "</td>")
                        ' Period prints only when Val gives a positive number. Period 5 with
                        ' PeriodTypeDesc "Days" shows "5 Days", while Period 0 or non-numeric text
                        ' leaves the number blank and still prints "Days".
                        sPeriod = ""
                        If Not IsDBNull(dr("Period")) Then
                            If Val(dr("Period")) > 0 Then
                                sPeriod = dr("Period")
                            Else
                                sPeriod = ""
                            End If

                        End If
                        sb.AppendLine("<td class='TableData EMRPrescPeriod'>" & HtmlText(sPeriod) & " " & HtmlText(IIf(IsDBNull(dr("PeriodTypeDesc")), "", dr("PeriodTypeDesc"))) & "</td>")
                        If Not IsDBNull(dr("Remarks")) Then
                            sb.AppendLine("<td class='TableData EMRPrescRemarks' style='white-space:normal;word-break: break-word;'>" & HtmlText(StrConv(dr("Remarks"), VbStrConv.ProperCase)) & "</td>")
                        Else
                            sb.AppendLine("<td class='TableData EMRPrescRemarks' style='white-space:normal;word-break: break-word;'></td>")
                        End If

                        ' Total quantity follows the same rule: only a positive value prints, so 0
                        ' leaves the cell empty.
                        sTotalQty = ""
                        If Not IsDBNull(dr("Total_Qty")) Then

                            If Val(dr("Total_Qty")) > 0 Then
                                sTotalQty = dr("Total_Qty")
                            Else
                                sTotalQty = ""
                            End If
                        End If
                        sb.AppendLine("<td class='TableData EMRPrescQty' style='text-align:right;' >" & HtmlText(sTotalQty) & "</td>")

                        sb.AppendLine("</tr>")
                    Next
                    sb.AppendLine("</table>")
                End If
                ' After [PrescDetails], sb still holds the table, so an empty sb here means there
                ' were no prescription rows. In that case the advices get their own grey
                ' Prescription heading; when a table exists, sb is cleared and only the advice
                ' text is added.
                PrintHTML = PrintHTML.Replace("[PrescDetails]", sb.ToString())

                If OOpConsultDto.OtherPrescriptionAdvices <> "" And sb.ToString() = "" Then
                    sb.AppendLine("<table class='TableData' style='width:100%;' cellspacing='0' cellpadding='5'>")
                    sb.AppendLine("              <tr>")
                    sb.AppendLine("     <td height='2' style='color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                    sb.AppendLine("         <strong>")
                    sb.AppendLine("             Prescription")
                    sb.AppendLine("         </strong>")
                    sb.AppendLine("     </td>")
                    sb.AppendLine(" </tr>")
                    sb.AppendLine(" </table>")
                    sb.AppendLine(" <table class='TableData' style='width:100%;'>")
                    sb.AppendLine("    <tr>")
                    ' CRLF pairs, then lone CR, then lone LF become breaks, in that order.
                    sb.AppendLine("   <td style='text-align:justify; white-space:normal;'>" + HtmlText(OOpConsultDto.OtherPrescriptionAdvices.ToString()).Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />") + "</td>")
                    sb.AppendLine("   </tr>")
                    sb.AppendLine("</table>")
                    PrintHTML = PrintHTML.Replace("[OtherAdvices]", sb.ToString())
                ElseIf OOpConsultDto.OtherPrescriptionAdvices <> "" Then
                    sb.Clear()
                    sb.AppendLine(" <table class='TableData' style='width:100%;'>")
                    sb.AppendLine("    <tr>")
                    ' Only LF is turned into a break in this branch.
                    sb.AppendLine("   <td style='text-align:justify; white-space:normal;'>" + HtmlText(OOpConsultDto.OtherPrescriptionAdvices).Replace(vbLf, "<br/>") + "</td>")
                    sb.AppendLine("   </tr>")
                    sb.AppendLine("</table>")
                    PrintHTML = PrintHTML.Replace("[OtherAdvices]", sb.ToString())

                Else
                    PrintHTML = PrintHTML.Replace("[OtherAdvices]", "")

                End If


            Else
                ' Without IncludePresc both prescription tokens are blanked; [ErxRefNo] is left as
                ' it is.
                PrintHTML = PrintHTML.Replace("[OtherAdvices]", "")
                PrintHTML = PrintHTML.Replace("[PrescDetails]", "")

            End If
            ' Unless From is "WE", the [DocNo] token receives the text display:none;.
            If Request("From") <> "WE" Then
                PrintHTML = PrintHTML.Replace("[DocNo]", "display:none;")
            End If
            ' E-mail mode checks each nonempty address against the same pattern before any PDF is
            ' made. A bad patient or lab address writes its status code and returns at once.
            If Request("Email") = "Y" Then
                If (Request("PatMailID") <> "") Then
                    If Not System.Text.RegularExpressions.Regex.IsMatch(Request("PatMailID"), "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$") Then
                        Response.Write("INVGSTINVAILDEMAILIDPAT")
                        Exit Sub
                    End If
                End If
                If (Request("LabMailID") <> "") Then
                    If Not System.Text.RegularExpressions.Regex.IsMatch(Request("LabMailID"), "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$") Then
                        Response.Write("INVGSTINVAILDEMAILIDLAB")
                        Exit Sub
                    End If
                End If

                ' The powered-by token is filled only in e-mail mode and blanked otherwise.
                PrintHTML = PrintHTML.Replace("[PoweredBy]", "Powered By Brarenor")
                Dim StrVisitDt As String = GenFxn.GetDateString(OOpConsultDto.VisitDate, "dd/MM/yyyy")
                ''Code for sending mail as per requirement
                Dim objPDFGenerator As New Cylaza.Sysatro.PdfGenerator.PDFGenerator()
                objPDFGenerator.SourceHtmlString = PrintHTML
                Dim FileNamePDF As String = "Investigation_" & Request("pt_no") & ".pdf"
                Dim PDFBytes As Byte() = objPDFGenerator.GeneratePdfDocumentAsByte(False)
                Dim ErrorString As String = objPDFGenerator.ErrorString
                If (Trim(ErrorString).Length > 0) Then
                    GenFxn.AddToLogFile("Investigation PDF : " & ErrorString)
                End If
                ' Each recipient gets its own MemoryStream over the same PDF bytes. The status
                ' written back reflects the last send attempted, so a lab result overwrites the
                ' patient result, and with neither address an empty string is written.
                Dim MemoryStreamPDF As New System.IO.MemoryStream(PDFBytes)
                Dim strInvstStatus As String = ""

                If (Request("PatMailID") <> "") Then
                    If GenFxn.SendAttachedMail(Request("PatMailID"), "Investigation_Patient ID  : " & Request("pt_no") & "_" & StrVisitDt, PrintHTML.ToString(), "", "", True, MemoryStreamPDF, FileNamePDF) = True Then

                        strInvstStatus = "INVGSTEMAILSENT"
                    Else

                        strInvstStatus = "INVGSTEMAILERROR"
                    End If
                End If
                If (Request("LabMailID") <> "") Then
                    Dim MemoryStreamPDFLab As New System.IO.MemoryStream(PDFBytes)
                    If GenFxn.SendAttachedMail(Request("LabMailID"), "Investigation_Patient ID  : " & Request("pt_no") & "_" & StrVisitDt, PrintHTML.ToString(), "", "", True, MemoryStreamPDFLab, FileNamePDF) = True Then
                        strInvstStatus = "INVGSTEMAILSENT"
                    Else
                        strInvstStatus = "INVGSTEMAILERROR"
                    End If
                End If
                ' Exit Sub returns before PrintAreaDiv is filled and before any download, so in
                ' e-mail mode the page shows no preview.
                Response.Write(strInvstStatus)
                Exit Sub
            Else
                PrintHTML = PrintHTML.Replace("[PoweredBy]", "")
            End If
            ' Every non-email path that reaches here shows the filled slip in the preview div,
            ' whether or not a download follows.
            PrintAreaDiv.InnerHtml = PrintHTML

            ' The download runs only when the outpatient template carried PDFFORMAT. A generator
            ' error is logged here, then rethrown, so the Catch logs it a second time with the
            ' method name and request URL.
            If PdfFormat = "Y" Then
                'Declaring an object of PDFGenerator

                Dim objPDFGenerator As New Cylaza.Sysatro.PdfGenerator.PDFGenerator()
                'Passing the HtmlString (which you want to convert to PDF)

                objPDFGenerator.SourceHtmlString = PrintHTML
                'Calling GenerateAndDownloadPdf method which is used to Generate the PDFDocument (preferably on UploadForm Page)
                'Also note that you can pass the second parameter as "false" if you don't want Landscape (but rather have Portrait) mode

                Dim FileName As String = "Investigation_" & Request("pt_no") & ".pdf"
                objPDFGenerator.GenerateAndDownloadPdf(FileName, False, False)

                Dim ErrorString As String = objPDFGenerator.ErrorString

                If (Trim(ErrorString).Length > 0) Then
                    GenFxn.AddToLogFile("Investigation:" & ErrorString)
                    Throw New System.Exception(ErrorString)
                End If
            End If


        Catch ex As Exception
            ' The Catch logs the method name, message and raw URL along with the exception and
            ' then swallows it. The caller gets a normal response carrying whatever had been
            ' assigned, which is an empty preview if the failure came before PrintAreaDiv was set.
            GenFxn.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex)

        End Try
    End Sub

End Class
