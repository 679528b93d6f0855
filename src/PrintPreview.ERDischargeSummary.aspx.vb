Imports System.IO
Imports System.Text
Imports Cylaza.Sysatro.PdfGenerator
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpResponse
Imports System.Web.HttpContext
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Net.Mail
Imports System.Web.UI.HtmlControls
Imports System.Drawing
Imports System.IO.MemoryStream
Imports System.Linq
Imports System.Data

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the printable ER discharge summary from an HTML template in the site's html folder,
    ''' replacing bracketed placeholder tokens with data for the patient, visit and doctor named in
    ''' the request query, then assigning the finished markup to PrintAreaDiv. The consultation key
    ''' found first by GetOpnKey drives the later lookups of examination notes, diagnoses, infusions
    ''' and medications. When loadERDischargeSummary returns no rows, the clinical tokens are
    ''' blanked, their rows get display:none;, and only the hospital phone number and name are
    ''' filled. All the work sits inside one Try, so an exception is logged and PrintAreaDiv is not
    ''' assigned by this call.
    ''' </summary>
    Private Sub LoadERDischargeSummaryPrint()
        Dim objAntenatalBLL As AntenatalBLL = New AntenatalBLL
        Dim GenFun As New GenFunction
        Dim dtPatientBasicDetails As New DataTable
        Dim _OpConsultDto As OpConsultDto
        Dim sbr As New System.Text.StringBuilder
        sbr.Append("")
        Dim dtPreviousDetails As New DataTable
        Dim myStrsample As String
        myStrsample = ""
        Dim Itemcoderad As String = ""
        Dim ItemcodeLis As String = ""
        Dim objDocDetail As New DoctorBLL
        Dim dtntrst, DtOpAdmissinfo As New DataTable
        Dim objCareDeskDetail As New CareDeskBLL
        Dim strprevious As String = "Previous"
        Dim filesample As IO.FileInfo
        Dim myStreanReadersample As IO.StreamReader
        Dim orderdate As Date
        Dim tmCount As Integer = 0
        Dim objBLLBill As New BillingBLL
        Dim objPatientBLL As New PatientBLL
        Dim _Criteria As New Criteria
        Dim Docdetlst As New List(Of DoctorDto)
        Dim dtdoc As New DataTable
        Dim objDoctorBLL As New DoctorBLL
        Dim objCareDeskBLL As New CareDeskBLL
        Try

            ' The template path is the application root from MapPath("~") plus the html subfolder.
            ' Every later Replace call works on the text read from this file, so a placeholder
            ' that is renamed in the template must be renamed here as well.
            Dim FilePath1sample As String = Server.MapPath("~") & "\html\"
            filesample = New IO.FileInfo(FilePath1sample & "ERDischargeSummary.html")
            myStreanReadersample = filesample.OpenText()
            ' The whole template is read into memory and HTML-decoded before any token is
            ' replaced, so entity-encoded text in the file becomes literal characters first.
            myStrsample = Server.HtmlDecode(myStreanReadersample.ReadToEnd)
            myStreanReadersample.Close()
            ' The template text is handed to PatientDetails before any of this method's own
            ' placeholders are filled.
            Call PatientDetails(myStrsample)
            Dim objPrescription As New PrescriptionBLL
            Dim ItemCode As String = String.Empty
            Dim OpnKey As Integer = 0
            Dim isPrinciaplCheck As Boolean = False
            ' The consultation key is looked up from the DoCode, PT_NO and visitno query values
            ' plus the HoCode session value. OpnKey stays 0 when no row comes back or OPN_KEY is
            ' null, and several later steps test for OpnKey > 0 to skip their lookups.
            Dim dtOpndetails As DataTable = objDocDetail.GetOpnKey(Request("DoCode"), Request("PT_NO"), Request("visitno"), Session("HoCode"))
            If (dtOpndetails.Rows.Count > 0) Then
                If (Not IsDBNull(dtOpndetails.Rows(0)("OPN_KEY"))) Then
                    OpnKey = dtOpndetails.Rows(0)("OPN_KEY")
                End If
            End If

            ' The patient row fetched here is kept in dtPatientBasicDetails, and no placeholder
            ' below reads from it.
            dtPatientBasicDetails = objPatientBLL.GetPatientById(Request("PT_NO"), "", "", "", "")
            _Criteria.Clear()
            Dim _OpConsultBLL As New OpConsultBLL
            _OpConsultDto = New OpConsultDto

            ' The consultation is loaded by OpnKey even when OpnKey is still 0. Its DoctorCode,
            ' trimmed, becomes the only criterion for the doctor lookup that fills [AttendingDr].
            _OpConsultDto = _OpConsultBLL.GetOpConsultation(OpnKey)
            _Criteria.Add("DoCode", "=", _OpConsultDto.DoctorCode.Trim, "")
            Docdetlst = objDoctorBLL.Retrieve(_Criteria)
            Dim dtnursenote As DataTable = objCareDeskBLL.GetLastNurseNotes(Request("PT_NO"), Request("visitno"))
            ' The ER assessment note supplies NA_SLNO. This serial number selects the matching row
            ' out of the last nurse notes, and it stays 0 when no assessment row exists or its
            ' value is null.
            Dim dtERInfo As DataTable = objCareDeskDetail.GetNurseNotes(Request("pt_no"), Request("VisitNo"), "ERASSESSMENT")
            Dim NaSlno As Integer = 0
            If dtERInfo.Rows.Count > 0 Then
                If Not IsDBNull(dtERInfo.Rows(0)("NA_SLNO")) Then
                    NaSlno = dtERInfo.Rows(0)("NA_SLNO")
                End If
            End If
            ' Only the first doctor returned is used, with the salutation and name joined by one
            ' space. An empty or Nothing list blanks the token so the bracket text never reaches
            ' the printout.
            If Docdetlst IsNot Nothing AndAlso Docdetlst.Count > 0 Then
                myStrsample = myStrsample.Replace("[AttendingDr]", Docdetlst(0).Salutation & " " & Docdetlst(0).DocName)
            Else
                myStrsample = myStrsample.Replace("[AttendingDr]", "")
            End If
            dtntrst = objCareDeskDetail.loadERDischargeSummary(Request("DoCode"), Request("PT_NO"), Request("visitno"), Session("HoCode"))

            ' At least one discharge row must exist for the full summary to be built. Otherwise
            ' the Else branch near the end blanks every token and hides the optional rows.
            If dtntrst.Rows.Count > 0 Then
                ' The visitdate query value is HTML-encoded once here and reused by every fallback
                ' date below, because it is user-supplied text placed into markup.
                Dim visitDateText As String = HttpUtility.HtmlEncode(Request("visitdate"))
                If (Not dtnursenote Is Nothing AndAlso dtnursenote.Rows.Count > 0) Then
                    ' The nurse notes are narrowed to the row whose Na_Slno equals the ER
                    ' assessment serial. For example, NaSlno 0 keeps only rows with Na_Slno=0.
                    ' When nothing matches, both dates fall back to the visit date.
                    If (dtnursenote.Select("Na_Slno=" & NaSlno & "").Count > 0) Then
                        dtnursenote = dtnursenote.Select("Na_Slno=" & NaSlno & "").CopyToDataTable()
                        Dim drnotes As DataRow = dtnursenote.Rows(0)
                        ' Both [DateOfAdmission] and [Arrivaldate] receive the same
                        ' NAD_ARRIVALTIME value, formatted dd/MM/yyyy HH:mm:ss by GetDateString.
                        If Not IsDBNull(drnotes("NAD_ARRIVALTIME")) Then
                            myStrsample = myStrsample.Replace("[DateOfAdmission]", GenFun.GetDateString(drnotes("NAD_ARRIVALTIME"), "dd/MM/yyyy HH:mm:ss"))
                        Else
                            ' The fallback joins the visit date text with the server's current
                            ' clock time, not a recorded time. For example, a visitdate value
                            ' followed by 14:05:09 if the page is printed then.
                            myStrsample = myStrsample.Replace("[DateOfAdmission]", visitDateText & " " & Date.Now.ToString("HH:mm:ss"))
                        End If
                        If Not IsDBNull(drnotes("NAD_ARRIVALTIME")) Then
                            myStrsample = myStrsample.Replace("[Arrivaldate]", GenFun.GetDateString(drnotes("NAD_ARRIVALTIME"), "dd/MM/yyyy HH:mm:ss"))
                        Else
                            myStrsample = myStrsample.Replace("[Arrivaldate]", visitDateText & " " & Date.Now.ToString("HH:mm:ss"))
                        End If
                    Else
                        myStrsample = myStrsample.Replace("[Arrivaldate]", visitDateText & " " & Date.Now.ToString("HH:mm:ss"))
                        myStrsample = myStrsample.Replace("[DateOfAdmission]", visitDateText & " " & Date.Now.ToString("HH:mm:ss"))
                    End If
                Else
                    myStrsample = myStrsample.Replace("[Arrivaldate]", visitDateText & " " & Date.Now.ToString("HH:mm:ss"))
                    myStrsample = myStrsample.Replace("[DateOfAdmission]", visitDateText & " " & Date.Now.ToString("HH:mm:ss"))
                End If
                ' A null discharge date leaves [Discahrgedate] empty, and unlike the optional text
                ' fields below its row is not hidden.
                If Not IsDBNull(dtntrst.Rows(0)("ODC_DISDATE")) Then
                    myStrsample = myStrsample.Replace("[Discahrgedate]", GenFun.GetDateString(dtntrst.Rows(0)("ODC_DISDATE"), "dd/MM/yyyy HH:mm:ss"))
                Else
                    myStrsample = myStrsample.Replace("[Discahrgedate]", "")
                End If
                ' Each optional text field follows the same rule. A non-null value is HTML-encoded
                ' into its token. A null value blanks the token and replaces that field's two row
                ' tokens with display:none;, which hides both the label row and the data row.
                If Not IsDBNull(dtntrst.Rows(0)("ODC_ADMISSIONREASON")) Then
                    myStrsample = myStrsample.Replace("[ReasonOfAdmission]", HttpUtility.HtmlEncode(dtntrst.Rows(0)("ODC_ADMISSIONREASON").ToString()))
                Else
                    myStrsample = myStrsample.Replace("[ReasonOfAdmission]", "")
                    myStrsample = myStrsample.Replace("[tradmname]", "display:none;")
                    myStrsample = myStrsample.Replace("[tradmdata]", "display:none;")
                End If

                If Not IsDBNull(dtntrst.Rows(0)("ODC_COMORBID")) Then
                    myStrsample = myStrsample.Replace("[CoMorbid]", HttpUtility.HtmlEncode(dtntrst.Rows(0)("ODC_COMORBID").ToString()))
                Else
                    myStrsample = myStrsample.Replace("[CoMorbid]", "")
                    myStrsample = myStrsample.Replace("[trcomorbid]", "display:none;")
                    myStrsample = myStrsample.Replace("[trcomorbiddata]", "display:none;")
                End If
                If Not IsDBNull(dtntrst.Rows(0)("ODC_FINDINGS")) Then
                    myStrsample = myStrsample.Replace("[SignificantFindings]", HttpUtility.HtmlEncode(dtntrst.Rows(0)("ODC_FINDINGS").ToString()))
                Else
                    myStrsample = myStrsample.Replace("[SignificantFindings]", "")
                    myStrsample = myStrsample.Replace("[trsignificant]", "display:none;")
                    myStrsample = myStrsample.Replace("[trsignificantname]", "display:none;")
                End If
                If Not IsDBNull(dtntrst.Rows(0)("ODC_DISCHARGECONDITION")) Then
                    myStrsample = myStrsample.Replace("[ConditiononDischarge]", HttpUtility.HtmlEncode(dtntrst.Rows(0)("ODC_DISCHARGECONDITION").ToString()))
                Else
                    myStrsample = myStrsample.Replace("[ConditiononDischarge]", "")
                    myStrsample = myStrsample.Replace("[trcondition]", "display:none;")
                    myStrsample = myStrsample.Replace("[trconditionname]", "display:none;")
                End If
                If (Not IsDBNull(dtntrst.Rows(0)("ODC_OTHERINSTRUCTION"))) Then
                    myStrsample = myStrsample.Replace("[otherInstructions]", HttpUtility.HtmlEncode(dtntrst.Rows(0)("ODC_OTHERINSTRUCTION").ToString()))
                Else
                    myStrsample = myStrsample.Replace("[otherInstructions]", "")
                    myStrsample = myStrsample.Replace("[trotherInstructions]", "display:none;")
                    myStrsample = myStrsample.Replace("[trotherInstructionsdata]", "display:none;")
                End If



                Dim strinstructions As String
                ' Each instruction flag is mapped from the stored code: "Y" gives Yes, "N" gives
                ' No, and null or any other value gives NA. The same pattern repeats for
                ' medication, diet and home-care instructions.
                If Not IsDBNull(dtntrst.Rows(0)("ODC_FOLLOWUPAPPREQ")) AndAlso (dtntrst.Rows(0)("ODC_FOLLOWUPAPPREQ").ToString() = "Y") Then
                    strinstructions = "Yes"
                Else
                    If Not IsDBNull(dtntrst.Rows(0)("ODC_FOLLOWUPAPPREQ")) AndAlso (dtntrst.Rows(0)("ODC_FOLLOWUPAPPREQ").ToString() = "N") Then
                        strinstructions = "No"
                    Else
                        strinstructions = "NA"
                    End If
                End If
                myStrsample = myStrsample.Replace("[followup]", strinstructions)

                ' strinstructions is reset before each flag. Every branch assigns it again anyway,
                ' so no earlier value can leak into the next token.
                strinstructions = String.Empty
                If Not IsDBNull(dtntrst.Rows(0)("ODC_MEDICATIONINSTRUCTION")) AndAlso (dtntrst.Rows(0)("ODC_MEDICATIONINSTRUCTION").ToString() = "Y") Then
                    strinstructions = "Yes"
                Else
                    If Not IsDBNull(dtntrst.Rows(0)("ODC_MEDICATIONINSTRUCTION")) AndAlso (dtntrst.Rows(0)("ODC_MEDICATIONINSTRUCTION").ToString() = "N") Then
                        strinstructions = "No"
                    Else
                        strinstructions = "NA"
                    End If
                End If
                myStrsample = myStrsample.Replace("[InsOnMed]", strinstructions)

                strinstructions = String.Empty
                If Not IsDBNull(dtntrst.Rows(0)("ODC_DIETINSTRUCTION")) AndAlso (dtntrst.Rows(0)("ODC_DIETINSTRUCTION").ToString() = "Y") Then
                    strinstructions = "Yes"
                Else
                    If Not IsDBNull(dtntrst.Rows(0)("ODC_DIETINSTRUCTION")) AndAlso (dtntrst.Rows(0)("ODC_DIETINSTRUCTION").ToString() = "N") Then
                        strinstructions = "No"
                    Else
                        strinstructions = "NA"
                    End If
                End If
                myStrsample = myStrsample.Replace("[InsOnDiet]", strinstructions)

                strinstructions = String.Empty
                If Not IsDBNull(dtntrst.Rows(0)("ODC_HOMECAREINSTRUCTION")) AndAlso (dtntrst.Rows(0)("ODC_HOMECAREINSTRUCTION").ToString() = "Y") Then
                    strinstructions = "Yes"
                Else
                    If Not IsDBNull(dtntrst.Rows(0)("ODC_HOMECAREINSTRUCTION")) AndAlso (dtntrst.Rows(0)("ODC_HOMECAREINSTRUCTION").ToString() = "N") Then
                        strinstructions = "No"
                    Else
                        strinstructions = "NA"
                    End If
                End If
                myStrsample = myStrsample.Replace("[HomeCareIns]", strinstructions)

                strinstructions = String.Empty
                ' The transport code "1" prints Own Transport and "4" prints Ambulance. Any other
                ' code, including null, prints Others.
                If Not IsDBNull(dtntrst.Rows(0)("ODC_TRANSPORTATIONMODE")) AndAlso (dtntrst.Rows(0)("ODC_TRANSPORTATIONMODE").ToString() = "1") Then
                    strinstructions = "Own Transport"
                Else
                    If Not IsDBNull(dtntrst.Rows(0)("ODC_TRANSPORTATIONMODE")) AndAlso (dtntrst.Rows(0)("ODC_TRANSPORTATIONMODE").ToString() = "4") Then
                        strinstructions = "Ambulance"
                    Else
                        strinstructions = "Others"
                    End If
                End If
                myStrsample = myStrsample.Replace("[ModeOfTrans]", strinstructions)


                ' When a description is stored, it is appended after a spaced colon, so it reads
                ' as a continuation of the mode of transport text.
                If (Not IsDBNull(dtntrst.Rows(0)("ODC_Transportationothdesc"))) Then
                    myStrsample = myStrsample.Replace("[others]", "&nbsp; : &nbsp;" & dtntrst.Rows(0)("ODC_Transportationothdesc"))
                Else
                    myStrsample = myStrsample.Replace("[others]", "")
                End If

                Dim strdocnote1 As String = String.Empty
                Dim objEmrItem As New EMRItemBLL
                ' The examination rows for this consultation are loaded with the other criteria
                ' left empty. They are then filtered by description so that only the listed
                ' sections remain.
                Dim DtLoadComp As DataTable = objEmrItem.LoadCompExam(OpnKey, Nothing, "", "", "", "", 0)
                Dim strArray() As String = {"chief complaints", "history of present illness", "past history", "provisional diagnosis", "advice", "menstrual"}
                ' One filter clause is built per listed description and the clauses are joined
                ' with OR. DataTable.Select therefore keeps a row that matches any one of the six.
                Dim strCondition As String = String.Join(" OR ", strArray.Select(Function(str) BuildDescriptionFilter(str)))
                Dim DtProcedure() As DataRow = DtLoadComp.Select(strCondition)
                If (DtProcedure.Length > 0) Then
                    ' CopyToDataTable throws when given no rows, so an empty match is replaced
                    ' with Clone instead. Clone gives an empty table with the same columns, and
                    ' the COMPEXAMTYPE filter below can then run safely.
                    DtLoadComp = DtProcedure.CopyToDataTable()
                Else
                    DtLoadComp = DtLoadComp.Clone()
                End If

                ' Only rows of exam type 10 become doctor-note table rows. With none,
                ' [DoctorNotes] is replaced by an empty string.
                Dim Dr() As DataRow = DtLoadComp.Select("COMPEXAMTYPE = 10")
                If Dr.Length > 0 Then
                    Dim DtLoadCompNotesRecord As DataTable = Dr.CopyToDataTable
                    Dim dtTable As New StringBuilder
                    Dim RowCount As Integer = 1
                    For Each dr1 As DataRow In DtLoadCompNotesRecord.Rows
                        dtTable.AppendLine("<tr>")
                        ' Line breaks become <br /> in a fixed order. CRLF pairs are replaced
                        ' first, then any lone CR, then any lone LF. For example, "a" CRLF "b"
                        ' becomes "a<br />b". Replacing CR first would leave "a<br />" LF "b",
                        ' which then turns into two breaks.
                        dtTable.AppendLine("  <td style='width:15%; white-space: pre-wrap; word-wrap: break-word;font-weight:bold;'>" & dr1("DESCRIPTION").ToString().Replace((Chr(13) & Chr(10)), "<br />").Replace(Chr(13), "<br />").Replace(Chr(10), "<br />") & "</td>")
                        dtTable.AppendLine("  <td style='width:70%; white-space: pre-wrap; word-wrap: break-word;'>" & dr1("REMARKS").ToString().Replace((Chr(13) & Chr(10)), "<br />").Replace(Chr(13), "<br />").Replace(Chr(10), "<br />") & "</td>")
                        dtTable.AppendLine("</tr>")
                        RowCount = RowCount + 1
                    Next
                    strdocnote1 = dtTable.ToString()
                End If
                myStrsample = myStrsample.Replace("[DoctorNotes]", strdocnote1)
                strdocnote1 = String.Empty
                Dim dtdiagnosis As DataTable
                Dim strdiagnosis As String = String.Empty
                Dim dbDiagnosis As New DiagnosisBLL
                ' The diagnoses are loaded by patient number and consultation key. An empty result
                ' blanks both diagnosis tokens and hides both diagnosis rows.
                dtdiagnosis = dbDiagnosis.LoadDiagnosis(Request("PT_NO"), OpnKey, "", "")
                If dtdiagnosis.Rows.Count > 0 Then
                    strdiagnosis = strdiagnosis + "<tr><td>"

                    ' An empty filter with the sort ICD_LEVEL returns every row ordered by level,
                    ' so level-1 rows come before level-2 rows.
                    For Each DRows As DataRow In dtdiagnosis.Select("", "ICD_LEVEL")

                        ' isPrinciaplCheck makes the Secondary Diagnosis heading appear only once,
                        ' before the first level-2 row. The Principal Diagnosis heading is written
                        ' before each level-1 row.
                        If DRows("ICD_LEVEL") = 2 And isPrinciaplCheck = False Then
                            isPrinciaplCheck = True
                            strdiagnosis = strdiagnosis + "<div class='SubText'> Secondary Diagnosis </div><br />"
                        Else
                            If DRows("ICD_LEVEL") = 1 Then
                                strdiagnosis = strdiagnosis + "<div class='SubText'> Principal Diagnosis </div><br />"
                            End If

                        End If
                        strdiagnosis = strdiagnosis + "<article style='color: black;' > "
                        If (DRows("ICD_TYPE") = 1) Then
                            strdiagnosis = strdiagnosis + "<b>" + "? "
                        End If

                        Dim strStage As String = ""
                        ' Each diagnosis is written as its code, a dash and its description.
                        ' strStage is always empty here.
                        strdiagnosis = strdiagnosis & DRows("ICD_CODE") & "</b>" & " - " & DRows("ICD_DESC") & strStage & " </article>"
                    Next
                    ' The diagnosis list fills [Diagnosis]. The separate heading token is blanked
                    ' and its label row hidden, so the headings built in the loop serve as the
                    ' labels.
                    myStrsample = myStrsample.Replace("[Diagnosis]", strdiagnosis.ToString)
                    myStrsample = myStrsample.Replace("[DiagnosisName]", "")
                    myStrsample = myStrsample.Replace("[trdiagnosis]", "display:none;")
                Else
                    myStrsample = myStrsample.Replace("[Diagnosis]", "")
                    myStrsample = myStrsample.Replace("[DiagnosisName]", "")
                    myStrsample = myStrsample.Replace("[trdiagnosis]", "display:none;")
                    myStrsample = myStrsample.Replace("[trdiagnosisdata]", "display:none;")

                End If

                Dim DtInfusion As New DataTable
                Dim DtMedication As New DataTable
                ' Infusions and medications are fetched only for a real consultation key. With
                ' OpnKey 0, both remain the empty tables created just above, and all of the
                ' treatment section is hidden.
                If OpnKey > 0 Then
                    DtInfusion = objPrescription.LoadERInfusions(OpnKey)
                    DtMedication = objPrescription.LoadERMedications(OpnKey)
                End If

                ' The section title is shown when either list has rows. For example, 0 infusions
                ' and 2 medications still shows Summary of procedure and Treatment.
                If DtInfusion.Rows.Count > 0 Or DtMedication.Rows.Count > 0 Then
                    myStrsample = myStrsample.Replace("[procedureandTreatmentName]", "Summary of procedure and Treatment")

                Else
                    myStrsample = myStrsample.Replace("[procedureandTreatmentName]", "")
                    myStrsample = myStrsample.Replace("[trProtreat]", "display:none;")
                    myStrsample = myStrsample.Replace("[trProTreatName]", "display:none;")

                End If
                ' ItemCode collects the infusion block and then the medication block as one HTML
                ' string, which fills [procedureandTreatment] further down. Infusion values are
                ' written with ToString as stored, and null columns become a non-breaking space
                ' cell.
                If DtInfusion.Rows.Count > 0 Then

                    ItemCode = ItemCode + "<div class='FLM10 LGBorder LGShadow' style='    width: 97.5%;color:black;margin-bottom: 1%;'>"
                    ItemCode = ItemCode + " <p class='DisHead' style='margin-bottom: 1%;margin-top:1%;'>Infusion Details</p>"
                    ItemCode = ItemCode + "<table  style='width:100%;'>"
                    ItemCode = ItemCode + " <tr>"
                    ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Date</th>"
                    ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Time</th>"
                    ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Fluid Type</th>"
                    ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>INF. Time</th>"
                    ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Additives</th>"
                    ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Doctor</th>"
                    ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Start Time</th>"
                    ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>End Time</th>"
                    ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Given by</th>"
                    ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Reviewed By</th>"
                    ItemCode = ItemCode + "</tr>"
                    For Each dr1 As DataRow In DtInfusion.Rows
                        ItemCode = ItemCode + "<tr>"
                        If (Not IsDBNull(dr1("OrderDate"))) Then
                            ItemCode = ItemCode + "<td style='text-align: left;'>" + dr1("OrderDate").ToString() + "</td>"
                        Else
                            ItemCode = ItemCode + "<td>&nbsp;</td>"
                        End If
                        If (Not IsDBNull(dr1("OrderTime"))) Then
                            ItemCode = ItemCode + "<td style='text-align: left;'>" + dr1("OrderTime").ToString() + "</td>"
                        Else
                            ItemCode = ItemCode + "<td>&nbsp;</td>"
                        End If
                        If (Not IsDBNull(dr1("FluidName"))) Then
                            ItemCode = ItemCode + "<td style='text-align: left;'>" + dr1("FluidName").ToString() + "</td>"
                        Else
                            ItemCode = ItemCode + "<td>&nbsp;</td>"
                        End If
                        If (Not IsDBNull(dr1("InfTime"))) Then
                            ItemCode = ItemCode + "<td style='text-align: left;'>" + dr1("InfTime").ToString() + "</td>"
                        Else
                            ItemCode = ItemCode + "<td>&nbsp;</td>"
                        End If
                        If (Not IsDBNull(dr1("Additives"))) Then
                            ItemCode = ItemCode + "<td style='text-align: left;'>" + dr1("Additives").ToString() + "</td>"
                        Else
                            ItemCode = ItemCode + "<td>&nbsp;</td>"
                        End If
                        If (Not IsDBNull(dr1("OrderedDRName"))) Then
                            ItemCode = ItemCode + "<td style='text-align: left;'>" + dr1("OrderedDRName").ToString() + "</td>"
                        Else
                            ItemCode = ItemCode + "<td>&nbsp;</td>"
                        End If

                        If (Not IsDBNull(dr1("StartTime"))) Then
                            ItemCode = ItemCode + "<td style='text-align: left;'>" + dr1("StartTime").ToString() + "</td>"
                        Else
                            ItemCode = ItemCode + "<td>&nbsp;</td>"
                        End If
                        If (Not IsDBNull(dr1("EndTime"))) Then
                            ItemCode = ItemCode + "<td style='text-align: left;'>" + dr1("EndTime").ToString() + "</td>"
                        Else
                            ItemCode = ItemCode + "<td>&nbsp;</td>"
                        End If

                        Dim objUser As New UserProfileBLL
                        Dim dtUser As New DataTable
                        ' GivenBy and CheckedBy hold user codes. Each one is resolved to
                        ' UserShortName through a per-row query, and a missing user prints a blank
                        ' cell. Single quotes are doubled to fit the SQL string literal, so a code
                        ' O'N becomes 'O''N'.
                        If (Not IsDBNull(dr1("GivenBy"))) Then
                            dtUser = objUser.GetDatatable("A.US_CODE = '" & dr1("GivenBy").Trim.Replace("'", "''") & "'")
                            If dtUser.Rows.Count > 0 Then

                                ItemCode = ItemCode + "<td style='text-align: left;'>" + dtUser.Rows(0)("UserShortName").ToString() + "</td>"
                            Else
                                ItemCode = ItemCode + "<td>&nbsp;</td>"
                            End If
                        Else
                            ItemCode = ItemCode + "<td>&nbsp;</td>"
                        End If
                        If (Not IsDBNull(dr1("CheckedBy"))) Then
                            dtUser = objUser.GetDatatable("A.US_CODE = '" & dr1("CheckedBy").Trim.Replace("'", "''") & "'")
                            If dtUser.Rows.Count > 0 Then
                                ItemCode = ItemCode + "<td style='text-align: left;'>" + dtUser.Rows(0)("UserShortName").ToString() + "</td>"
                            Else
                                ItemCode = ItemCode + "<td>&nbsp;</td>"
                            End If
                        Else
                            ItemCode = ItemCode + "<td>&nbsp;</td>"
                        End If
                        ItemCode = ItemCode + "</tr>"
                    Next
                    ItemCode = ItemCode + "</table>"
                    ItemCode = ItemCode + "</div>"
                End If

                If OpnKey > 0 Then
                    sbr.Clear()
                    If DtMedication.Rows.Count > 0 Then
                        ItemCode = ItemCode + "<div class='FLM10 LGBorder LGShadow' style='    width: 97.5%;color:black;margin-bottom: 1%;'>"
                        ItemCode = ItemCode + "<p class='DisHead' style='margin-bottom: 1%;margin-top:1%;'>Medication Details</p>"
                        ItemCode = ItemCode + "<table style='width:100%;'>"
                        ItemCode = ItemCode + " <tr>"
                        ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Time ordered</th>"
                        ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Medication</th>"
                        ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Dose</th>"
                        ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Unit</th>"
                        ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Route</th>"
                        ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Ordered by</th>"
                        ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Time given</th>"
                        ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Given by</th>"
                        ItemCode = ItemCode + "<th style='text-align: left;' class='TableHead'>Reviewed by</th>"
                        ItemCode = ItemCode + "</tr>"
                        For Each dr1 As DataRow In DtMedication.Rows
                            ItemCode = ItemCode + "<tr>"
                            If (Not IsDBNull(dr1("EditTime"))) Then
                                ' The order time is printed with the invariant culture in 24-hour
                                ' day/month/year form, so the output does not depend on the
                                ' server's regional settings.
                                ItemCode = ItemCode + "<td style='text-align: left;'>" & CDate(dr1("EditTime")).ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "</td>"
                            Else
                                ItemCode = ItemCode + "<td>&nbsp;</td>"
                            End If
                            If (Not IsDBNull(dr1("FullMedicineName"))) Then
                                ' StrConv with ProperCase capitalizes the first letter of each
                                ' word and lowercases the rest. For example, "PARACETAMOL 500MG"
                                ' becomes "Paracetamol 500mg". The ordering doctor's name gets the
                                ' same treatment.
                                ItemCode = ItemCode + "<td style='text-align: left;'>" + StrConv(dr1("FullMedicineName").ToString(), VbStrConv.ProperCase) + "</td>"
                            Else
                                ItemCode = ItemCode + "<td>&nbsp;</td>"
                            End If

                            If (Not IsDBNull(dr1("Dosage"))) Then
                                ItemCode = ItemCode + "<td style='text-align: left;'>" + dr1("Dosage").ToString() + "</td>"
                            Else
                                ItemCode = ItemCode + "<td>&nbsp;</td>"
                            End If
                            If (Not IsDBNull(dr1("UOM"))) Then
                                ItemCode = ItemCode + "<td style='text-align: left;'>" + dr1("UOM").ToString() + "</td>"
                            Else
                                ItemCode = ItemCode + "<td>&nbsp;</td>"
                            End If
                            If (Not IsDBNull(dr1("Route"))) Then
                                ItemCode = ItemCode + "<td style='text-align: left;'>" + dr1("Route").ToString() + "</td>"
                            Else
                                ItemCode = ItemCode + "<td>&nbsp;</td>"
                            End If
                            If (Not IsDBNull(dr1("OrderedDoc"))) Then
                                ItemCode = ItemCode + "<td style='text-align: left;'>" + StrConv(dr1("OrderedDoc").ToString(), VbStrConv.ProperCase) + "</td>"
                            Else
                                ItemCode = ItemCode + "<td>&nbsp;</td>"
                            End If
                            If (Not IsDBNull(dr1("GivenTime"))) Then
                                ItemCode = ItemCode + "<td style='text-align: left;'>" & dr1("GivenTime") & "</td>"
                            Else
                                ItemCode = ItemCode + "<td>&nbsp;</td>"
                            End If
                            Dim objUser As New UserProfileBLL
                            Dim dtUser As New DataTable
                            If (Not IsDBNull(dr1("GivenBy"))) Then
                                dtUser = objUser.GetDatatable("A.US_CODE = '" & dr1("GivenBy").Trim.Replace("'", "''") & "'")
                                If dtUser.Rows.Count > 0 Then
                                    ItemCode = ItemCode + "<td style='text-align: left;'>" + dtUser.Rows(0)("UserShortName").ToString() + "</td>"
                                Else
                                    ItemCode = ItemCode + "<td>&nbsp;</td>"
                                End If
                            Else
                                ItemCode = ItemCode + "<td>&nbsp;</td>"
                            End If
                            If (Not IsDBNull(dr1("CheckedBy"))) Then
                                dtUser = objUser.GetDatatable("A.US_CODE = '" & dr1("CheckedBy").Trim.Replace("'", "''") & "'")
                                If dtUser.Rows.Count > 0 Then
                                    ItemCode = ItemCode + "<td style='text-align: left;'>" + dtUser.Rows(0)("UserShortName").ToString() + "</td>"
                                Else
                                    ItemCode = ItemCode + "<td>&nbsp;</td>"
                                End If
                            Else
                                ItemCode = ItemCode + "<td>&nbsp;</td>"
                            End If
                            ItemCode = ItemCode + "</tr>"
                        Next
                        ItemCode = ItemCode + "</table>"
                        ItemCode = ItemCode + "</div>"
                    End If

                End If

                ' The token is filled with whatever blocks were built, or an empty string when
                ' neither list produced one.
                If ItemCode <> String.Empty Then
                    myStrsample = myStrsample.Replace("[procedureandTreatment]", ItemCode.ToString)
                Else
                    myStrsample = myStrsample.Replace("[procedureandTreatment]", "")
                End If

                orderdate = Date.Now

                ' The print time uses a 12-hour clock with an AM/PM marker under the invariant
                ' culture. For example, 14:05:09 prints as 02:05:09 PM.
                Dim ConvDate As String = orderdate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)

                myStrsample = myStrsample.Replace("[Printdate]", ConvDate)



                Dim sbSign As New System.Text.StringBuilder
                Dim objRegistrationBLL As New CANewRegistrationBLL
                Dim dtDoctors As New DataTable
                Dim dtDr, dtDrAuth As New DataTable
                Dim verify As String = "N"
                dtDoctors = objRegistrationBLL.GetDoctors("", "")
                ' A signature block is built only when DoCode is present in the request. The
                ' doctor row is taken from the full doctor list by matching DO_CODE. When no row
                ' matches, dtDr stays the empty table declared above and [DrSignature] becomes
                ' empty.
                If Not IsNothing(Request("DoCode")) Then
                    If dtDoctors.Rows.Count > 0 Then
                        If dtDoctors.Select("DO_CODE='" & Request("DoCode") & "'").Count > 0 Then
                            dtDr = dtDoctors.Select("DO_CODE='" & Request("DoCode") & "'").CopyToDataTable
                        End If
                    End If

                    ' The signature image is added only when ODC_SIGNAUTH is exactly "Y". A null
                    ' value or any other value prints the name and qualification without the
                    ' image.
                    If (Not IsDBNull(dtntrst.Rows(0)("ODC_SIGNAUTH"))) Then
                        If (dtntrst.Rows(0)("ODC_SIGNAUTH") = "Y") Then
                            verify = "Y"
                        Else
                            verify = "N"
                        End If
                    Else
                        verify = "N"
                    End If
                    If (dtDr.Rows.Count > 0) Then
                        If verify = "Y" Then
                            sbSign.AppendLine("<div style='width:48%;margin-bottom: 38px;display: inline-block;margin-top: 26px;'><span style='font-weight: bold;font-size: 12px;'>Dr. " & dtDr.Rows(0)("DOC_NAME").ToString & "</span>")
                            If Not IsDBNull(dtDr.Rows(0)("doc_qual")) Then
                                sbSign.AppendLine("<br /><span style='font-weight: bold;font-size: 12px;' class='DSApprovedDes'> " & dtDr.Rows(0)("doc_qual") & "</span>")
                            End If
                            ' The signature image is requested from AjaxRequest.aspx with the
                            ' doctor code. The code is URL-encoded for the query string and then
                            ' attribute-encoded for the SRC attribute.
                            sbSign.AppendLine("<br /><img SRC='../AjaxRequest.aspx?ReqType=EMR-GetDocSignature&docode=" & HttpUtility.HtmlAttributeEncode(HttpUtility.UrlEncode(Request("DoCode"))) & "'>")
                            sbSign.AppendLine("</div>")
                        Else
                            sbSign.AppendLine("<div style='width:48%;margin-bottom: 38px;display: inline-block;margin-top: 26px;'><span style='font-weight: bold;font-size: 12px;'>Dr. " & dtDr.Rows(0)("DOC_NAME").ToString & "</span>")
                            If Not IsDBNull(dtDr.Rows(0)("doc_qual")) Then
                                sbSign.AppendLine("<br /><span style='font-weight: bold;font-size: 12px;' class='DSApprovedDes'> " & dtDr.Rows(0)("doc_qual") & "</span>")
                            End If
                            sbSign.AppendLine("</div>")
                        End If
                    End If
                End If
                myStrsample = myStrsample.Replace("[DrSignature]", sbSign.ToString())


                ' The emergency phone number and hospital name come from the HoCode session value.
                ' Each column that is missing or null blanks its token. This block is repeated in
                ' the Else branch so both paths fill these tokens.
                Dim dtEINumber As DataTable = objCareDeskDetail.GetEmergencyPhno(Session("HoCode"))
                If (dtEINumber.Rows.Count > 0) Then
                    If (Not IsDBNull(dtEINumber.Rows(0)("PHNO"))) Then
                        myStrsample = myStrsample.Replace("[phoneNumber]", dtEINumber.Rows(0)("PHNO"))
                    Else
                        myStrsample = myStrsample.Replace("[phoneNumber]", "")
                    End If
                    If (Not IsDBNull(dtEINumber.Rows(0)("MHC_DESC"))) Then
                        myStrsample = myStrsample.Replace("[Hospital]", dtEINumber.Rows(0)("MHC_DESC"))
                    Else
                        myStrsample = myStrsample.Replace("[Hospital]", "")
                    End If
                Else
                    myStrsample = myStrsample.Replace("[phoneNumber]", "")
                    myStrsample = myStrsample.Replace("[Hospital]", "")
                End If
            Else
                Dim dtEINumber As DataTable = objCareDeskDetail.GetEmergencyPhno(Session("HoCode"))
                If (dtEINumber.Rows.Count > 0) Then
                    If (Not IsDBNull(dtEINumber.Rows(0)("PHNO"))) Then
                        myStrsample = myStrsample.Replace("[phoneNumber]", dtEINumber.Rows(0)("PHNO"))
                    Else
                        myStrsample = myStrsample.Replace("[phoneNumber]", "")
                    End If
                    If (Not IsDBNull(dtEINumber.Rows(0)("MHC_DESC"))) Then
                        myStrsample = myStrsample.Replace("[Hospital]", dtEINumber.Rows(0)("MHC_DESC"))
                    Else
                        myStrsample = myStrsample.Replace("[Hospital]", "")
                    End If
                Else
                    myStrsample = myStrsample.Replace("[phoneNumber]", "")
                    myStrsample = myStrsample.Replace("[Hospital]", "")
                End If
                ' With no discharge row, every clinical token is replaced by an empty string and
                ' every optional row token by display:none;. The brackets keep names such as
                ' [Diagnosis] and [DiagnosisName] distinct, so the order of these replacements
                ' does not change the result.
                myStrsample = myStrsample.Replace("[Arrivaldate]", "")
                myStrsample = myStrsample.Replace("[DateOfAdmission]", "")
                myStrsample = myStrsample.Replace("[otherInstructions]", "")
                myStrsample = myStrsample.Replace("[DoctorNotes]", "")
                myStrsample = myStrsample.Replace("[Discahrgedate]", "")
                myStrsample = myStrsample.Replace("[ReasonOfAdmission]", "")
                myStrsample = myStrsample.Replace("[CoMorbid]", "")
                myStrsample = myStrsample.Replace("[Diagnosis]", "")
                myStrsample = myStrsample.Replace("[SignificantFindings]", "")
                myStrsample = myStrsample.Replace("[DiagnosisName]", "")
                myStrsample = myStrsample.Replace("[procedureandTreatmentName]", "")
                myStrsample = myStrsample.Replace("[procedureandTreatment]", "")
                myStrsample = myStrsample.Replace("[ConditiononDischarge]", "")
                myStrsample = myStrsample.Replace("[followup]", "")
                myStrsample = myStrsample.Replace("[InsOnMed]", "")
                myStrsample = myStrsample.Replace("[InsOnDiet]", "")
                myStrsample = myStrsample.Replace("[HomeCareIns]", "")
                myStrsample = myStrsample.Replace("[ModeOfTrans]", "")
                myStrsample = myStrsample.Replace("[others]", "")
                myStrsample = myStrsample.Replace("[DrSignature]", "")
                myStrsample = myStrsample.Replace("[Printdate]", "")
                myStrsample = myStrsample.Replace("[tradmname]", "display:none;")
                myStrsample = myStrsample.Replace("[tradmdata]", "display:none;")
                myStrsample = myStrsample.Replace("[trcomorbid]", "display:none;")
                myStrsample = myStrsample.Replace("[trcomorbiddata]", "display:none;")
                myStrsample = myStrsample.Replace("[trsignificant]", "display:none;")
                myStrsample = myStrsample.Replace("[trsignificantname]", "display:none;")
                myStrsample = myStrsample.Replace("[trcondition]", "display:none;")
                myStrsample = myStrsample.Replace("[trconditionname]", "display:none;")
                myStrsample = myStrsample.Replace("[trdiagnosis]", "display:none;")
                myStrsample = myStrsample.Replace("[trdiagnosisdata]", "display:none;")
                myStrsample = myStrsample.Replace("[trProtreat]", "display:none;")
                myStrsample = myStrsample.Replace("[trProTreatName]", "display:none;")
                myStrsample = myStrsample.Replace("[trfollow]", "display:none;")
                myStrsample = myStrsample.Replace("[Discharge]", "display:none;")
                myStrsample = myStrsample.Replace("[Dischargedata]", "display:none;")
                myStrsample = myStrsample.Replace("[trotherInstructions]", "display:none;")
                myStrsample = myStrsample.Replace("[trotherInstructionsdata]", "display:none;")

            End If

            ' The finished markup is written into the page's print container. Tokens that were
            ' never replaced stay in the output as literal bracket text.
            PrintAreaDiv.InnerHtml = myStrsample

        Catch ex As Exception
            ' Exceptions are logged with the method name, message and raw request URL and are not
            ' rethrown. The page still renders, without this summary having been assigned.
            GenFun.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
