Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Text
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports Cylaza
Imports Cylaza.Sysatro.PdfGenerator
Imports System.Drawing.Imaging

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the printable prescription by loading an HTML template and replacing its bracketed
    ''' placeholders with consultation, doctor, drug, diagnosis, allergy and signature data. It then
    ''' ends in one of three ways: with Email=Y it writes a status code and stops; otherwise it sets
    ''' the page div and either streams a PDF or queues a browser print. PrescRegLang defaults to
    ''' "N" and is passed unchanged to both prescription data loads.
    ''' </summary>
    Private Sub LoadPrescriptionDetails(Optional ByVal PrescRegLang As String = "N")
        Dim dtprescription As DataTable
        Dim PrescBll As New Sysatro.CAS.Domain.PrescriptionBLL
        dtprescription = New DataTable
        Dim strTemplate As String = ""
        Dim strPrintContent As String = ""
        Dim sbprint As New System.Text.StringBuilder
        Dim genFunctions As New GenFunction
        Dim doctorsettings As New Sysatro.CAS.Core.DoctorSettingsDto
        ' Holds "N" or "Y". It is set once from the template marker or the query string and read
        ' only at the end to choose between a PDF download and a browser print.
        Dim drpdfgeneration As String = "N"
        Dim strdiscmedicine As String = ""
        ' sbprint is used only to build the Other Advices block and is cleared right after that
        ' block is substituted.
        sbprint.Append("")

        Dim strHTML As String = ""
        Dim sTotalQty As String = ""
        Dim tokenNo As String = ""

        ' A single builder is reused for the drug table, then the diagnosis block, then the
        ' allergy block. It is cleared between uses so one section's HTML never leaks into the
        ' next placeholder.
        Dim prescription As New StringBuilder
        Dim sPeriod As String = ""
        ' printTableList is parsed from the template further down, and printTable then receives
        ' its "[item List]" definition. Both start as empty instances, so they are never Nothing.
        Dim printTableList As New PrintTableList
        Dim printTable As New PrintTable
        Try

            spTitle.InnerText = "Prescription"
            ''Added to select from files
            Dim PathURL As String = String.Concat(Server.MapPath("~"), "\html\") '  our root path to the Directory all the html should follow here it is [~] for simplicity
            Dim file As New IO.FileInfo(PathURL & "PrescriptionSlip.html")

            Dim oRead As IO.StreamReader = file.OpenText()
            ' The whole file is HTML-decoded before any substitution, so placeholders or markers
            ' stored entity-encoded in the file become literal and can be matched by the Replace
            ' calls below.
            strTemplate = Server.HtmlDecode(oRead.ReadToEnd()) 'opening 
            oRead.Close()
            ' Order matters: hospital and patient placeholders are filled first, and only then is
            ' the table layout parsed out of the partly filled template.
            genFunctions.HospitalInformation(strTemplate, "")
            PatientDetails(strTemplate)
            printTableList = genFunctions.GetPrintTable(strTemplate)

            ' Either a PDFFORMAT marker in the template or PrintPDF=Y in the request switches the
            ' final output to PDF; one of the two is enough.
            If strTemplate.IndexOf("PDFFORMAT") > 0 Or Request("PrintPDF") = "Y" Then
                drpdfgeneration = "Y"
            End If

            Dim oOpConsultDto As New Sysatro.CAS.Core.OpConsultDto
            Dim objOPConsultBLL As New Sysatro.CAS.Domain.OpConsultBLL
            Dim oDoctorDto As New Sysatro.CAS.Core.DoctorDto
            Dim oDoctorBLL As New Sysatro.CAS.Domain.DoctorBLL
            Dim oCriteria As New Sysatro.CAS.Core.Criteria

            Dim BillPresc As New Sysatro.CAS.Domain.PharmacyBLL
            Dim dtBilledPresc As New DataTable
            ' Billed details are loaded only when BmcSlno is supplied. Otherwise dtBilledPresc
            ' stays an empty table, and the BilledMedicineName column falls back to the plain
            ' prescribed name.
            If Len(Request("BmcSlno")) > 0 Then
                dtBilledPresc = BillPresc.GetBilledPrescDetails(Request("BmcSlno"), "")
            End If
            ' The consultation record loaded from OpnKey supplies the doctor code, visit dates,
            ' review date, advices, diagnosis text and signature flag used throughout the rest of
            ' the method.
            oOpConsultDto = objOPConsultBLL.GetOpConsultation(Request("OpnKey"))

            'Displaying MemberID
            If oOpConsultDto.InsuranceSlNo.Length > 0 Then
                Dim loInsuranceBLL As New Sysatro.CAS.Domain.InsuranceBLL
                Dim loInsuranceDto As New Sysatro.CAS.Core.InsuranceDto
                loInsuranceDto = loInsuranceBLL.GetInsurancesByInsSlNo(oOpConsultDto.InsuranceSlNo)
                If loInsuranceDto.InsuranceMemberID.Trim.Length = 0 Then
                    loInsuranceDto.InsuranceMemberID = loInsuranceDto.PolicyNumber
                End If
                If loInsuranceDto.InsuranceMemberID.Length > 0 Then
                    strTemplate = strTemplate.Replace("[MemberId]", loInsuranceDto.InsuranceMemberID.Trim)
                Else
                    strTemplate = strTemplate.Replace("[MemberId]", "")
                End If
            Else
                strTemplate = strTemplate.Replace("[MemberId]", "")
            End If
            ' Height and weight are fetched only when the template actually uses one of the
            ' placeholders. Any value whose Val is not above zero prints as "0"; for example, an
            ' empty OPN_WEIGHT gives Val 0, so "0" is shown.
            If strTemplate.IndexOf("[Weight]") > 0 Or strTemplate.IndexOf("[Height]") > 0 Then
                Dim dtHeightAndWeight As New DataTable
                dtHeightAndWeight = objOPConsultBLL.GetHeightAndWeightDetails(oOpConsultDto.VisitSlNo, oOpConsultDto.PatientNo, oOpConsultDto.DoctorCode)
                If dtHeightAndWeight.Rows.Count > 0 Then
                    strTemplate = strTemplate.Replace("[Weight]", IIf(Val(dtHeightAndWeight.Rows(0)("OPN_WEIGHT").ToString()) > 0, dtHeightAndWeight.Rows(0)("OPN_WEIGHT").ToString(), "0"))
                    strTemplate = strTemplate.Replace("[Height]", IIf(Val(dtHeightAndWeight.Rows(0)("OPN_HEIGHT").ToString()) > 0, dtHeightAndWeight.Rows(0)("OPN_HEIGHT").ToString(), "0"))
                Else
                    strTemplate = strTemplate.Replace("[Weight]", "0")
                    strTemplate = strTemplate.Replace("[Height]", "0")
                End If
            End If
            Dim SettingsBLL As New Sysatro.CAS.Domain.SettingsBLL

            ' Doctor settings are keyed by the DoCode request parameter. The doctor's name,
            ' qualification and registration further down come from the consultation's DoctorCode
            ' instead.
            doctorsettings = SettingsBLL.GetDoctorSettings(Request("DoCode"))
            ' Hiding the hospital header is done twice: the placeholder becomes "0", and a client
            ' script hides tblHospHeader once the page loads.
            If doctorsettings.HidePrescHospitalHead = "Y" Then
                strTemplate = strTemplate.Replace("[DispHospHead]", "0")
                RunScript("$('#tblHospHeader').hide();", True)
            Else
                strTemplate = strTemplate.Replace("[DispHospHead]", "")
            End If

            ' Date.MinValue marks a consultation with no review. In that case the heading, the
            ' date and the token placeholders are all blanked rather than left as raw brackets.
            If oOpConsultDto.ReviewDate <> Date.MinValue Then
                strTemplate = strTemplate.Replace("[ReviewDateHead]", "Review On")
                strTemplate = strTemplate.Replace("[ReviewDate]", genFunctions.GetDateString(oOpConsultDto.ReviewDate, "dd/MM/yyyy"))
                ' The token is looked up by doctor, patient and review date, and is printed with a
                ' "Token " prefix only when the lookup returns a non-empty value.
                tokenNo = PrescBll.GetToken(Request("DoCode"), Request("PT_NO"), oOpConsultDto.ReviewDate)
                If tokenNo <> "" Then
                    strTemplate = strTemplate.Replace("[Token]", "Token " + tokenNo)
                Else
                    strTemplate = strTemplate.Replace("[Token]", "")
                End If
            Else
                strTemplate = strTemplate.Replace("[ReviewDateHead]", "")
                strTemplate = strTemplate.Replace("[ReviewDate]", "")
                strTemplate = strTemplate.Replace("[Token]", "")
            End If

            oCriteria.Add("DoCode", "=", oOpConsultDto.DoctorCode, "")
            ' The doctor is the first match for the consultation's doctor code. ElementAtOrDefault
            ' returns Nothing when there is no match, and the property reads below would then
            ' throw into the Catch.
            oDoctorDto = oDoctorBLL.Retrieve(oCriteria).ElementAtOrDefault(0)

            strTemplate = strTemplate.Replace("[DoctorName]", oDoctorDto.DocName.ToString)
            strTemplate = strTemplate.Replace("[DocQualification]", oDoctorDto.DocQualification.ToString)
            strTemplate = strTemplate.Replace("[Speciality]", oDoctorDto.Speciality.ToString)
            strTemplate = strTemplate.Replace("[Department]", oDoctorDto.DepartmentName.ToString)
            If doctorsettings.DrConsultType <> "" Then
                strTemplate = strTemplate.Replace("[ConsultType]", doctorsettings.DrConsultType)
            Else
                strTemplate = strTemplate.Replace("[ConsultType]", "")
            End If
            If doctorsettings.DirectOPDNumber <> "" Then
                strTemplate = strTemplate.Replace("[OPDNumber]", doctorsettings.DirectOPDNumber)
            Else
                strTemplate = strTemplate.Replace("[OPDNumber]", "")
            End If
            ' The registration number line is added only when the caller passes REG=Y.
            If Request("REG") = "Y" Then
                strTemplate = strTemplate.Replace("[REGISTRATION]", "Reg No: " + oDoctorDto.DocRegNo.ToString)
            Else
                strTemplate = strTemplate.Replace("[REGISTRATION]", "")
            End If
            Dim IsUpper As Boolean = False
            ' A literal <!--[Uppercase=Y]--> comment in the template switches medicine names in
            ' the built-in table layout from proper case to upper case.
            If strTemplate.Contains("<!--[Uppercase=Y]-->") Then
                IsUpper = True
            End If
            ' Invariant culture keeps the slash separators and the digit order fixed whatever
            ' culture the server runs under.
            strTemplate = strTemplate.Replace("[DoVisit]", oOpConsultDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))

            ' hh with tt gives a 12-hour clock followed by AM or PM.
            strTemplate = strTemplate.Replace("[VisitDateTime]", oOpConsultDto.VisitDateTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))

            If oOpConsultDto.OtherPrescriptionAdvices <> "" Then
                Dim OtherPrescriptionAdvices As String = oOpConsultDto.OtherPrescriptionAdvices.ToString
                ' The advices are HTML-encoded before line breaks are turned into <br />, so the
                ' inserted tags survive and only user text is escaped. Environment.NewLine is
                ' replaced first so a CR-LF pair becomes one break, not two.
                OtherPrescriptionAdvices = Web.HttpUtility.HtmlEncode(OtherPrescriptionAdvices)
                OtherPrescriptionAdvices = OtherPrescriptionAdvices.Replace(Environment.NewLine, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
                sbprint.AppendLine(" <table style='width:100%;'>")
                sbprint.AppendLine("    <tr>")
                sbprint.AppendLine("   <td><b>Other Advices</b></td>")
                sbprint.AppendLine("   </tr>")
                sbprint.AppendLine("    <tr>")
                sbprint.AppendLine("   <td style='white-space:Normal;word-break: break-word;'>" & OtherPrescriptionAdvices & "</td>")
                sbprint.AppendLine("   </tr>")
                sbprint.AppendLine("</table>")
            End If
            ' The placeholder is replaced even when there are no advices, and then receives an
            ' empty string.
            strTemplate = strTemplate.Replace("[OtherAdvices]", sbprint.ToString)
            sbprint.Clear()
            Dim objHSDto As New Sysatro.CAS.Core.HospitalSettingsDto

            Dim sbW As New StringWriter
            Dim oW As New HtmlTextWriter(sbW)
            dtprescription.Clear()
            ' Hospital settings supply the emergency number here and, later, the
            ' chkGenericnameonly and CheckMedGen switches that decide how medicine names and
            ' allergy names are laid out.
            objHSDto = SettingsBLL.GetHospitalSettings()
            If objHSDto.EmergencyPhoneNumber <> "" Then
                strTemplate = strTemplate.Replace("[EmergencyNo]", objHSDto.EmergencyPhoneNumber)
            Else
                strTemplate = strTemplate.Replace("[EmergencyNo]", "0")
            End If
            ' Val turns a missing or non-numeric OpnKey into 0 for the prescription lookup.
            dtprescription = PrescBll.LoadPrescription(Val(Request("OpnKey")), PrescRegLang, "", "", "")

            Dim dtOpMulDosage As DataTable
            ' All multi-dosage rows for the consultation are loaded once. They are matched to each
            ' drug row later with DataTable.Select.
            dtOpMulDosage = PrescBll.LoadMultiDosage(oOpConsultDto.OpnKey, "", PrescRegLang, "")

            Dim Count As Integer = 0
            Dim uomdosage As Double = 0
            ' The configurable layout uses the "[item List]" table definition parsed from the
            ' template.
            printTable = printTableList.GetPrintTable("[item List]")
            ' With no prescription rows, [Details] becomes empty and [ErxRefNo] is not replaced.
            ' The reference number comes from the first row only.
            If dtprescription.Rows.Count > 0 Then
                strTemplate = strTemplate.Replace("[ErxRefNo]", dtprescription.Rows(0)("ERXREFNO").ToString())
                ' If the template defines any print tables, the columns come from the template's
                ' field list; otherwise the fixed built-in column set further below is used.
                If printTableList.PrintTables.Count > 0 Then
                    prescription.AppendLine("<table class='TableData tblOppresc' cellspacing='0' cellpadding='4' style='" & printTable.TableStyle & "'>")
                    prescription.AppendLine("<thead>")
                    prescription.AppendLine("      <tr style='" & printTable.HeaderRowStyle & "' >")
                    ' Only visible fields produce headers. Each header's style is the field style
                    ' followed by the table's default header cell style.
                    For Each PrintField As PrintField In printTable.Fields
                        If PrintField.Visible Then
                            prescription.AppendLine("        <th style='" & PrintField.HeaderStyle & printTable.HeaderDefaultCellStyle & "'>" & PrintField.Title & "</th>")

                        End If
                    Next
                    prescription.AppendLine("      </tr>")
                    prescription.AppendLine("     </thead>")
                    prescription.AppendLine("     <tbody >")
                    For Each Row As DataRow In dtprescription.Rows
                        Count = Count + 1
                        prescription.AppendLine("<tr style='" & printTable.ItemRowStyle & "' >")
                        For Each PrintField As PrintField In printTable.Fields
                            If PrintField.Visible Then
                                ' Each visible field adds one cell chosen by its Id. An Id not
                                ' listed here adds no cell to the row.
                                Select Case PrintField.Id
                                    Case "Sl#"
                                        prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Count & "</td>")
                                    Case "GenericName"
                                        ' In this layout names are escaped only for < and >, by
                                        ' plain Replace rather than full HTML encoding.
                                        prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("GenericName").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                                    Case "MedicineName"
                                        prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("MedicineName").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                                    Case "BilledMedicineName"
                                        ' For BilledMedicineName, the billed row whose
                                        ' PrescitemCode equals the item code is found. If its
                                        ' DRC_SALECODE differs, the billed item is shown under the
                                        ' prescribed name; for example, prescribed "A" billed as
                                        ' "B" prints "A<br/>(B)". Every other case prints the
                                        ' prescribed name alone.
                                        If dtBilledPresc.Rows.Count > 0 Then
                                            If dtBilledPresc.Select("PrescitemCode='" & Row("ItemCode") & "'").Length > 0 Then
                                                Dim dtBM As New DataTable
                                                dtBM = dtBilledPresc.Select("PrescitemCode='" & Row("ItemCode") & "'").CopyToDataTable()
                                                If dtBM.Rows.Count > 0 Then
                                                    If dtBM.Rows(0)("PrescitemCode").ToString() <> dtBM.Rows(0)("DRC_SALECODE").ToString() Then
                                                        prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("MedicineName").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "<br/>(" & dtBM.Rows(0)("BilledItem").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & ")</td>")
                                                    Else
                                                        prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("MedicineName").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                                                    End If
                                                Else
                                                    prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("MedicineName").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                                                End If
                                            Else
                                                prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("MedicineName").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                                            End If
                                        Else
                                            prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("MedicineName").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                                        End If

                                    Case "GenericMedicine"
                                        prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("GenericName").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & " (" & Row("MedicineName").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & ") </td>")
                                    Case "MedicineGeneric"
                                        prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("MedicineName").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & " (" & Row("GenericName").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & ") </td>")
                                    Case "Strength"
                                        prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("Strength").ToString() & "</td>")
                                    Case "Dosage"
                                        prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("Dosage").ToString() & "</td>")
                                    Case "Uom"
                                        prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("UOM").ToString() & "</td>")
                                    Case "Frequency"
                                        ' MultipleFreq is stored as the text "true". Its dosage
                                        ' rows are matched by ExtMedCode for external medicines,
                                        ' or otherwise by ItemCode together with VSNORDER equal to
                                        ' the row's itemslno.
                                        If Not IsDBNull(Row("MultipleFreq")) AndAlso Row("MultipleFreq") = "true" Then
                                            Dim drv() As DataRow
                                            If Not IsDBNull(Row("ExternalMedicine")) Then
                                                If Row("ExternalMedicine") = "Y" Then
                                                    drv = dtOpMulDosage.Select("ExtMedCode='" & Row("ExternalMedicineCode") & "'")
                                                Else
                                                    drv = dtOpMulDosage.Select("ItemCode='" & Row("ItemCode") & "'  AND VSNORDER='" & Row("itemslno") & "'")

                                                End If
                                            Else
                                                drv = dtOpMulDosage.Select("ItemCode='" & Row("ItemCode") & "'  AND VSNORDER='" & Row("itemslno") & "'")

                                            End If

                                            Dim drFreq As String = ""
                                            Dim FrequencyType As String = ""
                                            Dim InitialDayOnly As Boolean = True
                                            Dim CheckDaysCount As Boolean = False
                                            Dim lvcount As String = ""

                                            If Not drv Is Nothing Then
                                                Dim i As Integer = 0
                                                ' Each matched dosage row adds one line: column 7,
                                                ' column 4, a unit letter mapped from column 8, and
                                                ' column 12 in brackets when it is not null, each
                                                ' line ending in <br />. A unit other than Days,
                                                ' Months, Hours or Weeks adds no letter.
                                                For Each drMultiDosage As DataRow In drv
                                                    Dim drType As String = ""
                                                    If drMultiDosage.Item(8) = "Days" Then
                                                        drType = "D"
                                                    ElseIf drMultiDosage.Item(8) = "Months" Then
                                                        drType = "M"
                                                    ElseIf drMultiDosage.Item(8) = "Hours" Then
                                                        drType = "H"
                                                    ElseIf drMultiDosage.Item(8) = "Weeks" Then
                                                        drType = "W"
                                                    End If

                                                    If i = 0 Then
                                                        ' The first line uses one space after column 7 and
                                                        ' later lines use two; browsers collapse the
                                                        ' spacing, so the printed text looks the same.
                                                        drFreq = drMultiDosage.Item(7) & " " & drMultiDosage.Item(4) & "  " & drType
                                                        If Not IsDBNull(drMultiDosage.Item(12)) Then
                                                            drFreq = drFreq & " (" & drMultiDosage.Item(12) & ")" & "<br />"
                                                        Else
                                                            drFreq = drFreq & "<br />"
                                                        End If
                                                    Else
                                                        drFreq = drFreq & drMultiDosage.Item(7) & "  " & drMultiDosage.Item(4) & "  " & drType

                                                        If Not IsDBNull(drMultiDosage.Item(12)) Then
                                                            drFreq = drFreq & " (" & drMultiDosage.Item(12) & ")" & "<br />"
                                                        Else
                                                            drFreq = drFreq & "<br />"
                                                        End If
                                                    End If
                                                    i = i + 1
                                                    ' The same rule as in the built-in layout sets
                                                    ' InitialDayOnly here, but this cell prints only the
                                                    ' frequency lines.
                                                    If Val(drMultiDosage.Item(3)) > 0 Then
                                                        CheckDaysCount = True
                                                        InitialDayOnly = True
                                                    ElseIf CheckDaysCount = True Then
                                                        InitialDayOnly = True
                                                    Else
                                                        InitialDayOnly = False
                                                    End If
                                                    lvcount = lvcount & drMultiDosage.Item(3) & "<br />"
                                                Next
                                            End If
                                            ' When no dosage rows matched, the cell falls back to
                                            ' the row's stored MultiDosage text.
                                            If drFreq.Trim() = "" Then
                                                drFreq = Row("MultiDosage").ToString()
                                            End If
                                            prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & drFreq & "</td>")
                                        Else
                                            prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("Frequency").ToString() & "</td>")

                                        End If
                                    Case "Route"
                                        prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("Route").ToString() & "</td>")
                                    Case "Period"
                                        ' Period and its type description are joined with a space,
                                        ' whatever the period value.
                                        prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("Period").ToString() & " " & Row("PeriodTypeDesc").ToString() & "</td>")
                                    Case "Remarks"
                                        ' Remarks are fully HTML-encoded, unlike the name columns
                                        ' above.
                                        prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Web.HttpUtility.HtmlEncode(Row("Remarks").ToString()) & "</td>")
                                    Case "TotalQty"
                                        prescription.AppendLine("<td style='" & PrintField.ItemStyle & printTable.ItemDefaultCellStyle & "'>" & Row("Total_Qty").ToString() & "</td>")
                                End Select
                            End If
                        Next
                        prescription.AppendLine("</tr>")
                    Next
                    prescription.AppendLine("        </tbody></table>")
                Else

                    ' This fixed layout runs when the template defines no print tables. It uses
                    ' CSS classes, so its look is controlled by the stylesheet rather than by the
                    ' template.
                    prescription.AppendLine("<table class='TableData tblOppresc' style='width:100%;' cellspacing='0' cellpadding='4'>")
                    prescription.AppendLine("<tr>")
                    prescription.AppendLine("<th class='TableHead EMRPrescSlno' align='left' style='width:5%;' >Sl#</th>")
                    ' The medicine column heading follows the same chkGenericnameonly switch that
                    ' decides, per row, whether only the generic name is printed.
                    If objHSDto.chkGenericnameonly Then
                        prescription.AppendLine("<th class='TableHead EMRPrescMed' align='left'  style='width:25%;' >Generic Name</th>")
                    Else
                        prescription.AppendLine("<th class='TableHead EMRPrescMed' align='left'  style='width:25%;' >Medicine</th>")
                    End If
                    ' HideUOMPrint=Y removes the Strength, Dosage and UOM headers. Every row
                    ' checks the same flag to drop the matching cells, so the headers and cells
                    ' stay aligned.
                    If Request("HideUOMPrint") = "Y" Then
                    Else
                        prescription.AppendLine("<th class='TableHead EMRPrescStrength' align='left' nowrap style='width:8%;' >Strength</th>")
                        prescription.AppendLine("<th class='TableHead EMRPrescDosage' align='left'  style='width:8%;' >Dosage</th>")
                        prescription.AppendLine("<th class='TableHead EMRPrescUOM' align='left' style='width:6%;' >UOM</th>")
                    End If
                    prescription.AppendLine("<th class='TableHead EMRPrescFreq' align='left' style='width:10%;' >Frequency</th>")
                    prescription.AppendLine("<th class='TableHead EMRPrescRoute' align='left' style='width:10%;'  >Route</th>")
                    prescription.AppendLine("<th class='TableHead EMRPrescPeriod' align='left' style='width:8%;'  >Period</th>")
                    prescription.AppendLine("<th class='TableHead EMRPrescRemarks' align='left' style='width:10%;'  >Remarks</th>")
                    prescription.AppendLine("<th class='TableHead EMRPrescQty' align='right' style='width:10%;'  >Total Qty</th>")
                    prescription.AppendLine("</tr>")
                    For Each row As DataRow In dtprescription.Rows
                        Count = Count + 1
                        ' uomdosage is the numeric dosage for rows with a single dosage. A null or
                        ' non-numeric Dosage becomes 0, which prints as an empty cell; for
                        ' example, "1.5" prints 1.5, while "abc" prints blank.
                        If Not IsDBNull(row("Dosage")) Then
                            uomdosage = Val(row("Dosage"))
                        Else
                            uomdosage = 0
                        End If

                        ' Drugs flagged as discharge medicine get an extra label inside the
                        ' medicine cell.
                        If row("DISCMEDICINE") = "Y" Then
                            strdiscmedicine = "<label class='ClsPrescdisMedicine'>(Discharge medicine)</label>"
                        Else
                            strdiscmedicine = ""
                        End If
                        prescription.AppendLine("<tr>")
                        ' The serial number is followed by a red E when the drug is an external
                        ' medicine.
                        prescription.AppendLine("<td class='TableData EMRPrescSlno'>" & Count & IIf(row("ExternalMedicine").ToString() = "Y", "<span style='color:red;text-align:right;font-weight:bold;'> E </span>", "") & "</td>") 'Highlighting external medicine
                        ' Name layout is chosen in this order of precedence: BrandOnlyinPrint=Y
                        ' shows the brand only; otherwise chkGenericnameonly shows the generic
                        ' only, always in proper case; otherwise CheckMedGen puts the generic
                        ' first with the brand in brackets, else the brand first with the generic
                        ' in brackets.
                        If Request("BrandOnlyinPrint") = "Y" Then
                            If IsUpper Then
                                prescription.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;align:left;'><label class='EMRPrescBrand'>" & Web.HttpUtility.HtmlEncode(StrConv(row("MedicineName"), VbStrConv.Uppercase)) & "</label>" & strdiscmedicine & "</td>")
                            Else
                                prescription.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;align:left;'><label class='EMRPrescBrand'>" & Web.HttpUtility.HtmlEncode(StrConv(row("MedicineName"), VbStrConv.ProperCase)) & "</label>" & strdiscmedicine & "</td>")
                            End If
                        ElseIf objHSDto.chkGenericnameonly = True Then
                            prescription.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;align:left;'><label class='EMRPrescGeneric'>" & StrConv(row("GenericName"), VbStrConv.ProperCase) & "</label>" & strdiscmedicine & "</td>")
                        Else
                            If objHSDto.CheckMedGen Then
                                If IsUpper Then
                                    prescription.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;'><label class='EMRPrescGeneric'>" & StrConv(row("GenericName"), VbStrConv.Uppercase) & "</label><label class='EMRPrescBrand'> (" & Web.HttpUtility.HtmlEncode(StrConv(row("MedicineName"), VbStrConv.Uppercase)) & ")</label>" & strdiscmedicine & "</td>")
                                Else
                                    prescription.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;'><label class='EMRPrescGeneric'>" & StrConv(row("GenericName"), VbStrConv.ProperCase) & "</label><label class='EMRPrescBrand'> (" & Web.HttpUtility.HtmlEncode(StrConv(row("MedicineName"), VbStrConv.ProperCase)) & ")</label>" & strdiscmedicine & "</td>")
                                End If
                            Else
                                If IsUpper Then
                                    prescription.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;'><label class='EMRPrescBrand'>" & Web.HttpUtility.HtmlEncode(StrConv(row("MedicineName"), VbStrConv.Uppercase)) & "</label><label class='EMRPrescGeneric'> (" & StrConv(row("GenericName"), VbStrConv.Uppercase) & ")</label>" + strdiscmedicine & "</td>")
                                Else
                                    prescription.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;'><label class='EMRPrescBrand'>" & Web.HttpUtility.HtmlEncode(StrConv(row("MedicineName"), VbStrConv.ProperCase)) & "</label><label class='EMRPrescGeneric'> (" & StrConv(row("GenericName"), VbStrConv.ProperCase) & ")</label>" & strdiscmedicine & "</td>")
                                End If
                            End If
                        End If
                        If Request("HideUOMPrint") = "Y" Then
                        Else
                            prescription.AppendLine("<td class='TableData EMRPrescStrength'>" & IIf(IsDBNull(row("Strength")), "", row("Strength")) & "</td>")
                        End If
                        ' Only rows whose MultipleFreq is the text "true" take the per-dosage
                        ' path. Any other non-null value and a null value both use the single
                        ' Dosage and Frequency columns.
                        If Not IsDBNull(row("MultipleFreq")) Then
                            If row("MultipleFreq") = "true" Then
                                Dim drv() As DataRow
                                If Not IsDBNull(row("ExternalMedicine")) Then
                                    If row("ExternalMedicine") = "Y" Then
                                        drv = dtOpMulDosage.Select("ExtMedCode='" & row("ExternalMedicineCode") & "'")
                                    Else
                                        drv = dtOpMulDosage.Select("ItemCode='" & row("ItemCode") & "'  AND VSNORDER='" & row("itemslno") & "'")
                                    End If
                                Else
                                    drv = dtOpMulDosage.Select("ItemCode='" & row("ItemCode") & "'  AND VSNORDER='" & row("itemslno") & "'")
                                End If

                                Dim drFreq As String = ""
                                Dim FrequencyType As String = ""
                                Dim InitialDayOnly As Boolean = True
                                Dim CheckDaysCount As Boolean = False

                                Dim lvcount As String = ""

                                If Not drv Is Nothing Then

                                    Dim i As Integer = 0
                                    ' The frequency lines are built exactly as in the configurable
                                    ' layout above, one line per matched dosage row.
                                    For Each drMultiDosage As DataRow In drv
                                        Dim drType As String = ""
                                        If drMultiDosage.Item(8) = "Days" Then
                                            drType = "D"
                                        ElseIf drMultiDosage.Item(8) = "Months" Then
                                            drType = "M"
                                        ElseIf drMultiDosage.Item(8) = "Hours" Then
                                            drType = "H"
                                        ElseIf drMultiDosage.Item(8) = "Weeks" Then
                                            drType = "W"
                                        End If

                                        If i = 0 Then
                                            drFreq = drMultiDosage.Item(7) & " " & drMultiDosage.Item(4) & "  " & drType
                                            If Not IsDBNull(drMultiDosage.Item(12)) Then
                                                drFreq = drFreq & " (" & drMultiDosage.Item(12) & ")" & "<br />"
                                            Else
                                                drFreq = drFreq & "<br />"
                                            End If
                                        Else
                                            drFreq = drFreq & drMultiDosage.Item(7) & "  " & drMultiDosage.Item(4) & "  " & drType

                                            If Not IsDBNull(drMultiDosage.Item(12)) Then
                                                drFreq = drFreq & " (" & drMultiDosage.Item(12) & ")" & "<br />"
                                            Else
                                                drFreq = drFreq & "<br />"
                                            End If
                                        End If
                                        i = i + 1

                                        ' Once any dosage row has a positive Val in column 3,
                                        ' CheckDaysCount stays True, and so InitialDayOnly stays
                                        ' True for the rest. For example, values "0","2","0" end
                                        ' True, while "0","0" end False. With no matched rows it
                                        ' keeps its initial True.
                                        If Val(drMultiDosage.Item(3)) > 0 Then
                                            CheckDaysCount = True
                                            InitialDayOnly = True
                                        ElseIf CheckDaysCount = True Then
                                            InitialDayOnly = True
                                        Else
                                            InitialDayOnly = False
                                        End If

                                        ' lvcount collects column 3 of each dosage row, one per
                                        ' line, so the Dosage cell lines up with the frequency
                                        ' lines.
                                        lvcount = lvcount & drMultiDosage.Item(3) & "<br />"

                                    Next
                                End If

                                If Request("HideUOMPrint") = "Y" Then
                                Else
                                    ' When any dosage row had a positive column 3 value, or no
                                    ' rows matched, the Dosage cell lists the per-line values;
                                    ' otherwise it shows the single uomdosage.
                                    If InitialDayOnly = True Then
                                        prescription.AppendLine("<td class='TableData EMRPrescDosage'>" & lvcount & "</td>")
                                        If Not IsDBNull(row("UOM")) Then
                                            prescription.AppendLine("<td class='TableData EMRPrescUOM'>" & StrConv(row("UOM"), VbStrConv.ProperCase) & "</td>")
                                        Else
                                            prescription.AppendLine("<td class='TableData EMRPrescUOM'></td>")
                                        End If
                                    Else
                                        If uomdosage <> 0 Then
                                            prescription.AppendLine("<td class='TableData EMRPrescDosage'>" & uomdosage & "</td>")
                                        Else
                                            prescription.AppendLine("<td class='TableData EMRPrescDosage'></td>")
                                        End If
                                        prescription.AppendLine("<td class='TableData'>" & StrConv(IIf(IsDBNull(row("UOM")), "", row("UOM")), VbStrConv.ProperCase) & "</td>")
                                    End If
                                End If

                                ' With no matched dosage rows, the frequency cell falls back to
                                ' the stored MultiDosage text.
                                If drFreq.Trim() = "" Then
                                    drFreq = row("MultiDosage").ToString()
                                End If
                                prescription.AppendLine("<td class='TableData EMRPrescFreq'>" & drFreq & "</td>")
                            Else
                                ' A non-"true" MultipleFreq prints the single dosage, the UOM in
                                ' proper case and the plain Frequency, the same as a null flag
                                ' below.
                                If Request("HideUOMPrint") = "Y" Then
                                Else
                                    If uomdosage <> 0 Then
                                        prescription.AppendLine("<td class='TableData EMRPrescDosage'>" & uomdosage & "</td>")
                                    Else
                                        prescription.AppendLine("<td class='TableData EMRPrescDosage'></td>")
                                    End If

                                    If Not IsDBNull(row("UOM")) Then
                                        prescription.AppendLine("<td class='TableData EMRPrescUOM'>" & StrConv(row("UOM"), VbStrConv.ProperCase) & "</td>")
                                    Else
                                        prescription.AppendLine("<td class='TableData EMRPrescUOM'></td>")
                                    End If
                                End If
                                prescription.AppendLine("<td class='TableData EMRPrescFreq'>" & IIf(IsDBNull(row("Frequency")), "", row("Frequency")) & "</td>")
                            End If

                        Else
                            If Request("HideUOMPrint") = "Y" Then
                            Else
                                If uomdosage <> 0 Then
                                    prescription.AppendLine("<td class='TableData EMRPrescDosage'>" & uomdosage & "</td>")
                                Else
                                    prescription.AppendLine("<td class='TableData EMRPrescDosage'></td>")
                                End If
                                If Not IsDBNull(row("UOM")) Then
                                    prescription.AppendLine("<td class='TableData EMRPrescUOM'>" & StrConv(row("UOM"), VbStrConv.ProperCase) & "</td>")
                                Else
                                    prescription.AppendLine("<td class='TableData EMRPrescUOM'></td>")
                                End If
                            End If
                            prescription.AppendLine("<td class='TableData EMRPrescFreq'>" & IIf(IsDBNull(row("Frequency")), "", row("Frequency")) & "</td>")
                        End If
                        ' Null route, frequency and strength values become empty cells, so every
                        ' row keeps the full column count.
                        prescription.AppendLine("<td class='TableData EMRPrescRoute'>" & IIf(IsDBNull(row("Route")), "", row("Route")) & "</td>")

                        ' The period number is printed only when its Val is above zero, but the
                        ' type description is still added; for example, Period 0 with "Days"
                        ' prints " Days".
                        If Not IsDBNull(row("Period")) Then
                            If Val(row("Period")) > 0 Then
                                sPeriod = row("Period")
                            Else
                                sPeriod = ""
                            End If
                        Else
                            sPeriod = ""
                        End If
                        prescription.AppendLine("<td class='TableData EMRPrescPeriod'>" & sPeriod & " " & IIf(IsDBNull(row("PeriodTypeDesc")), "", row("PeriodTypeDesc")) & "</td>")
                        If Not IsDBNull(row("Remarks")) Then
                            ' Remarks are converted to proper case first and then HTML-encoded,
                            ' and they wrap inside the cell.
                            prescription.AppendLine("<td class='TableData EMRPrescRemarks' style='white-space:normal;word-break: break-word;'>" & Web.HttpUtility.HtmlEncode(StrConv(row("Remarks"), VbStrConv.ProperCase)) & "</td>")
                        Else
                            prescription.AppendLine("<td class='TableData EMRPrescRemarks' style='white-space:normal;word-break: break-word;'></td>")
                        End If
                        ' Total quantity prints only when its Val is positive; zero, null or
                        ' non-numeric values leave the cell blank.
                        If Not IsDBNull(row("Total_Qty")) Then
                            If Val(row("Total_Qty")) > 0 Then
                                sTotalQty = row("Total_Qty")
                            Else
                                sTotalQty = ""
                            End If
                        Else
                            sTotalQty = ""
                        End If
                        prescription.AppendLine("<td class='TableData EMRPrescQty' style='text-align:right;' >" & sTotalQty & "</td>")
                        prescription.AppendLine("</tr>")
                    Next
                    prescription.AppendLine("</table>")
                End If
            End If

            ' An empty builder makes [Details] an empty string. The builder is cleared so the
            ' diagnosis block starts fresh.
            strTemplate = strTemplate.Replace("[Details]", prescription.ToString)
            prescription.Clear()
            Dim dtDiag As DataTable
            Dim checkotherDiag As Boolean = False
            ' The diagnosis block is built only when ShowDiag=Y; otherwise the placeholder is
            ' blanked.
            If Request("ShowDiag") = "Y" Then 'added for diagnosis within the prescription
                Dim ObjDiag As New Sysatro.CAS.Domain.DiagnosisBLL
                Dim checksecDiag As Boolean = False
                Dim checkprinDiag As Boolean = False

                If Request("OpnKey") <> 0 Then
                    ' Diagnoses are loaded by patient number and consultation key, and only when
                    ' OpnKey is not 0.
                    dtDiag = ObjDiag.LoadDiagnosis(Request("PT_NO"), Request("OpnKey"), "", "")
                    If dtDiag.Rows.Count > 0 Then
                        checkotherDiag = True
                        prescription.AppendLine(" <table class='TableData clstblEMRPrescOthDiag' style='width:100%;' cellspacing='0' cellpadding='5'>")
                        prescription.AppendLine("<tr ><td  class='EMRPrescDiagnosis' colspan='2' style='color: #000; background-color: #DDDDDD; height: 25px; margin-bottom: 5px;font-weight: bold;'>Diagnosis</td></tr>")
                    End If
                    ' Rows are sorted by ICD_LEVEL. Every level 1 row is labelled Principal, only
                    ' the first level 2 row is labelled Secondary, and all other rows get a blank
                    ' label cell.
                    For Each dr As DataRow In dtDiag.Select("", "ICD_LEVEL")
                        prescription.AppendLine("    <tr>")
                        If dr("ICD_LEVEL") = 2 And checksecDiag = False Then
                            checksecDiag = True
                            prescription.AppendLine("   <td style='width:130px;' >Secondary Diagnosis </td>")
                        ElseIf dr("ICD_LEVEL") = 1 Then
                            prescription.AppendLine("   <td style='width:130px;'>Principal Diagnosis </td>")
                        Else
                            prescription.AppendLine("   <td>&nbsp;</td>")
                        End If
                        ' ICD_TYPE 1 rows get a marker character before the code. Code and
                        ' description are both HTML-encoded.
                        If dr("ICD_TYPE") = 1 Then
                            prescription.AppendLine("<td style='white-space: normal;word-break: break-word;'>" + Chr(149))
                        Else
                            prescription.AppendLine("<td style='white-space: normal;word-break: break-word;'> ")
                        End If

                        prescription.AppendLine("<b>" & Web.HttpUtility.HtmlEncode(dr("ICD_CODE").ToString()) & "</b> - " & Web.HttpUtility.HtmlEncode(dr("ICD_DESC").ToString()) & "</td></tr>")
                    Next
                    ' Free-text other diagnosis opens its own table and heading when no coded
                    ' diagnoses were printed; otherwise it adds labelled rows inside the existing
                    ' table.
                    If oOpConsultDto.OtherDiagnosis <> Nothing Then
                        If checkotherDiag = False Then
                            prescription.AppendLine(" <table class='TableData clstblEMRPrescOthDiag' style='width:100%;' cellspacing='0' cellpadding='5'>")
                        End If
                        If checkotherDiag = False Then
                            prescription.AppendLine("<tr>")
                            prescription.AppendLine("   <td class='EMRPrescDiagnosis' colspan='2' style='color: #000; background-color: #DDDDDD; height: 25px; margin-bottom: 5px;font-weight: bold;' >Other Diagnosis </td>")
                            prescription.AppendLine("</tr>")
                            prescription.AppendLine("<tr>")
                            prescription.AppendLine("<td style='white-space: pre-wrap;word-break: break-word;' colspan='2' >" & Web.HttpUtility.HtmlEncode(oOpConsultDto.OtherDiagnosis.ToString).Replace(vbLf, "<br/>") & "</td>")
                            prescription.AppendLine("</tr>")
                        Else
                            prescription.AppendLine("<tr>")
                            prescription.AppendLine("   <td style='width:130px;' >  </td>")
                            prescription.AppendLine("</tr>")
                            prescription.AppendLine("<tr>")
                            prescription.AppendLine("   <td style='width:130px;'>Other Diagnosis </td>")
                            prescription.AppendLine("<td style='white-space: pre-wrap;word-break: break-word;'  >" & Web.HttpUtility.HtmlEncode(oOpConsultDto.OtherDiagnosis.ToString).Replace(vbLf, "<br/>") & "</td>")
                            prescription.AppendLine("</tr>")
                        End If
                    End If

                    ' The table is closed when either coded rows or other-diagnosis text opened
                    ' it, matching the two places where it can be opened.
                    If dtDiag.Rows.Count > 0 Or Not oOpConsultDto.OtherDiagnosis = Nothing Then
                        prescription.AppendLine("</table>")
                    End If
                End If

                strTemplate = strTemplate.Replace("[Diagnosis]", prescription.ToString)
            Else
                strTemplate = strTemplate.Replace("[Diagnosis]", "")
            End If

            Dim allergyBLL As New Sysatro.CAS.Domain.AllergiesBLL
            Dim dtAllergies As DataTable
            Dim dtotheralgy As New DataTable
            prescription.Clear()
            prescription.Append("")
            ' Two allergy lists are loaded for the patient with the same limit argument and
            ' different type codes. The "D" list is printed with generic and medicine names; the
            ' "X" list is printed with type and description.
            dtAllergies = allergyBLL.RetrieveAsDt(Request("PT_NO"), 50, "D")
            dtotheralgy = allergyBLL.RetrieveAsDt(Request("PT_NO"), 50, "X")
            If dtAllergies.Rows.Count > 0 Then
                prescription.AppendLine(" <table class='TableData' style='width:100%;' cellspacing='0' cellpadding='5'>")
            End If
            Dim iRowCount As Integer = 1

            If dtAllergies.Rows.Count > 0 Then
                prescription.AppendLine("    <tr>")
                prescription.AppendLine("   <td  class='EMRPrescAllergy' style='color: #000; background-color: #DDDDDD; height: 25px; margin-bottom: 5px;font-weight: bold;'><span>Allergic to</span></td>")
                prescription.AppendLine("   </tr>")
            End If

            For Each row As DataRow In dtAllergies.Rows
                prescription.AppendLine("    <tr>")
                'comparing generic or medicine name
                If objHSDto.CheckMedGen Then
                    prescription.AppendLine("   <td style='white-space: pre-wrap;'>" & iRowCount & ". " & StrConv(row("GenericName") & IIf(IsDBNull(row("MedicineItem")), "", " (" & row("MedicineItem") & ") "), VbStrConv.ProperCase) & "</td>")
                    prescription.AppendLine("   </tr>")
                Else
                    prescription.AppendLine("   <td style='white-space: pre-wrap;'>" & iRowCount & ". " & StrConv(row("MedicineItem") & IIf(IsDBNull(row("GenericName")), "", IIf(IsDBNull(row("MedicineItem")), row("GenericName"), " (" & row("GenericName") & ") ")), VbStrConv.ProperCase) & "</td>")
                    prescription.AppendLine("   </tr>")
                End If
                iRowCount += 1
            Next
            If dtAllergies.Rows.Count > 0 Then
                prescription.AppendLine(" </table>")
            End If

            If dtotheralgy.Rows.Count > 0 Then
                prescription.AppendLine(" <table class='TableData' style='width:100%;'>")
            End If
            ' Numbering restarts at 1 for the other-allergies table.
            iRowCount = 1

            If dtotheralgy.Rows.Count > 0 Then
                prescription.AppendLine("    <tr>")
                prescription.AppendLine("   <td><b>Other Allergies</b></td>")
                prescription.AppendLine("   </tr>")
            End If
            For Each row As DataRow In dtotheralgy.Rows
                prescription.AppendLine("    <tr>")
                ' Type and description are converted to proper case first and then HTML-encoded,
                ' so the case change never touches entity text.
                prescription.AppendLine("   <td style='white-space: pre-wrap;'>" & iRowCount & ". " & Web.HttpUtility.HtmlEncode(StrConv(row("ALGYTYPE") & " (" & row("OtherAllergy") & ") ", VbStrConv.ProperCase)) & "</td>")
                prescription.AppendLine("   </tr>")
                iRowCount += 1
            Next
            If dtotheralgy.Rows.Count > 0 Then
                prescription.AppendLine(" </table>")
            End If

            strTemplate = strTemplate.Replace("[Allergies]", prescription.ToString)
            ' The signature placeholders are filled only when the consultation is sign-authorized;
            ' otherwise [Signature] is blanked. The doctor code from the request is HTML-encoded
            ' before insertion.
            If oOpConsultDto.SignAuthorized = "Y" Then  'condition to display the doctor's signature if the user is signAuthorized 
                strTemplate = strTemplate.Replace("[SignDoCode]", Web.HttpUtility.HtmlEncode(Request("DoCode")))

                Dim doctorBll As New Sysatro.CAS.Domain.DoctorBLL
                Dim dtsignature As New DataTable
                Dim sigtext As New StringBuilder
                dtsignature = doctorBll.GetDoctorSignature(Request("DoCode"))
                If dtsignature.Rows.Count > 0 Then
                    ' The signature is embedded only when the SIG bytes are non-null, non-empty
                    ' and pass IsValidImage. It is inlined as a base64 data URL, so the HTML and
                    ' the PDF need no separate image request.
                    If Not IsDBNull(dtsignature.Rows(0)("SIG")) AndAlso CType(dtsignature.Rows(0)("SIG"), Byte()).Length > 0 Then
                        Dim byteArr As Byte()
                        byteArr = dtsignature.Rows(0)("SIG")
                        If IsValidImage(byteArr) Then
                            Dim ms As New MemoryStream(byteArr)
                            Dim imgSign As New System.Web.UI.HtmlControls.HtmlImage
                            Dim imageUrl As String = "data:image/png;base64," + Convert.ToBase64String(ms.ToArray(), 0, ms.ToArray().Length)
                            imgSign.Src = imageUrl
                            sigtext.AppendLine("<img src='" + imageUrl.ToString() + "'  alt='' />")


                        End If
                    End If
                End If
                strTemplate = strTemplate.Replace("[Signature]", sigtext.ToString())
            Else
                strTemplate = strTemplate.Replace("[Signature]", "")
            End If

            ' Email=Y writes a short status code instead of the page. An invalid patient or
            ' pharmacy address writes PRESCINVAILDEMAILID and returns before any PDF is built.
            If Request("Email") = "Y" Then 'this condition is used to mail 
                If Request("PatMailID") <> "" Then
                    If Not System.Text.RegularExpressions.Regex.IsMatch(Request("PatMailID"), "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$") Then
                        Response.Write("PRESCINVAILDEMAILID")
                        Return
                    End If
                End If

                If Request("PharmacyMailID") <> "" Then
                    If Not System.Text.RegularExpressions.Regex.IsMatch(Request("PharmacyMailID"), "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$") Then

                        Response.Write("PRESCINVAILDEMAILID")
                        Return
                    End If
                End If

                ' The powered-by footer text is filled in only for emailed output; in every other
                ' path the placeholder is blanked.
                strTemplate = strTemplate.Replace("[PoweredBy]", "Powered By Brarenor")
                Dim sVisitDate As String
                sVisitDate = genFunctions.GetDateString(oOpConsultDto.VisitDate, "dd/MM/yyyy")

                Dim pdf As New PDFGenerator
                pdf.SourceHtmlString = strTemplate
                Dim pdfstream As MemoryStream
                Dim strFileName = "Prescription_" & Request("pt_no") & ".pdf"
                ' The PDF is generated once and its bytes are shared by both recipients. Generator
                ' errors are only logged here, so the mail is still attempted.
                Dim pdfNew As Byte() = pdf.GeneratePdfDocumentAsByte(False)
                Dim errorString = pdf.ErrorString
                If Trim(errorString).Length > 0 Then
                    genFunctions.AddToLogFile("Precription PDF : " & errorString, Nothing, "", "")
                End If
                pdfstream = New MemoryStream(pdfNew)

                Dim RetVal As String = ""
                If Request("PatMailID") <> "" Then

                    ' The mail body is the filled HTML and the PDF is attached. The subject joins
                    ' the patient number and the visit date.
                    If genFunctions.SendAttachedMail(Request("PatMailID"), "Prescription_Patient ID  : " + Request("pt_no") & "_" & sVisitDate, strTemplate.ToString, "", "", True, pdfstream, strFileName) = True Then
                        RetVal = "PRESCEMAILSENT"
                    Else
                        RetVal = "PRESCEMAILERROR"
                    End If
                End If
                If Request("PharmacyMailID") <> "" Then
                    ' Each recipient gets its own MemoryStream over the same PDF bytes.
                    Dim pdfstream2 As New MemoryStream(pdfNew)

                    If genFunctions.SendAttachedMail(Request("PharmacyMailID"), "Prescription_Patient ID  : " + Request("pt_no") & "_" & sVisitDate, strTemplate.ToString, "", "", True, pdfstream2, strFileName) = True Then
                        ' An error wins: once either send has failed, RetVal stays
                        ' PRESCEMAILERROR. For example, a failed patient mail followed by a
                        ' successful pharmacy mail still reports an error. With neither address
                        ' given, an empty string is written.
                        If RetVal <> "PRESCEMAILERROR" Then RetVal = "PRESCEMAILSENT"
                    Else
                        RetVal = "PRESCEMAILERROR"
                    End If
                End If
                Response.Write(RetVal)
                ' Leaving here skips both the page rendering and the print or PDF step below.
                Exit Sub
            Else
                strTemplate = strTemplate.Replace("[PoweredBy]", "")
            End If
            ' The filled template is placed in the page's print area before either output mode
            ' runs.
            PrintAreaDiv.InnerHtml = strTemplate

            If drpdfgeneration = "Y" Then
                Dim pdf As New PDFGenerator
                pdf.SourceHtmlString = strTemplate
                Dim FileNamePDF = "Prescription_" & Request("pt_no") & ".pdf"
                ' The file is named after the patient number. A generator error is logged and then
                ' thrown, which sends it to the Catch below, where it is logged again.
                pdf.GenerateAndDownloadPdf(FileNamePDF, False, False)

                Dim errorString = pdf.ErrorString
                If Trim(errorString).Length > 0 Then
                    genFunctions.AddToLogFile("LoadPrescriptionDetails:" & errorString, Nothing, "", "")
                    Throw New Exception(errorString)
                End If
            Else
                ' The print dialog opens only after the window has fully loaded, so images such as
                ' the inline signature are in place.
                RunScript(" $(window).load(function () { window.print(); });", True)
            End If

        Catch ex As Exception
            ' Every failure is logged with the method name and the raw URL and then swallowed, so
            ' the page renders with whatever was set before the error.
            genFunctions.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
