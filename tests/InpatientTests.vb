Imports System.Text.RegularExpressions

Public Class InpatientTests
    ''' <summary>
    ''' Holds one admission's keys; each new Stay draws its own patient, doctor, admission and
    ''' consultation keys when constructed.
    ''' </summary>
    Private Class Stay
        Public PtNo As String = NewKey("PT")
        Public DoCode As String = NewKey("DR")
        Public IpNo As String = NewKey("IP")
        Public OpnKey As Integer = NewNumber()
        Public ReadOnly Property Query As String
            Get
                ' Starts with '&' so that Print can append it after "Page=..."; pages that need a
                ' visit add VisitNo themselves.
                Return "&PT_NO=" & PtNo & "&IPNo=" & IpNo & "&DoCode=" & DoCode
            End Get
        End Property
    End Class

    ''' <summary>A patient admitted on 01/03/2024 by a doctor, with one consultation (and its other advice) unless told otherwise.</summary>
    Private Shared Function Admit(ByVal advice As String, Optional ByVal consult As Boolean = True) As Stay
        Dim s As New Stay()
        Sql("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptd_dob) VALUES (@p0, 'IRIS INPATIENT', 'F', '1980-02-03')", s.PtNo)
        Sql("INSERT INTO doctor (do_code, docname, docqualification, docspeciality) VALUES (@p0, 'Ward Walker', 'MBBS MD', 'Medicine')", s.DoCode)
        Sql("INSERT INTO ipadmission (ip_no, pt_no, ipd_date) VALUES (@p0, @p1, '2024-03-01 09:30')", s.IpNo, s.PtNo)
        ' A Nothing advice is stored as DBNull, so the column is NULL. With consult False no
        ' ipconsult row exists, and s.OpnKey refers to nothing.
        If consult Then Sql("INSERT INTO ipconsult (opn_key, ip_no, pt_no, do_code, entry_date, ipothradvice) VALUES (@p0, @p1, @p2, @p3, '2024-03-02 10:00', @p4)", s.OpnKey, s.IpNo, s.PtNo, s.DoCode, If(advice, CObj(DBNull.Value)))
        Return s
    End Function

    ''' <summary>Two orders on 02/03/2024 (a lab test and an X-ray) and one on 03/03/2024; two prescriptions, one a
    ''' post-op insulin with two dose lines (keys in entry order); a drug and a food allergy.</summary>
    Private Shared Function AdmitWithOrders(Optional ByVal advice As String = Nothing) As Stay
        Dim s As Stay = Admit(advice)
        ' Positional insert, with @p3 to @p6 shared by all three rows. The sixth column is 1 for
        ' both LAB rows and 2 for the X-RAY, which is what Type=1 in the CPOE test filters on.
        Sql("INSERT INTO ipinvestigation VALUES (@p0, @p3, @p4, @p5, @p6, 1, 'LAB', 'Serum Sodium', '2024-03-02 10:15'), (@p1, @p3, @p4, @p5, @p6, 2, 'X-RAY', 'Chest PA View', '2024-03-02 11:00'), " &
            "(@p2, @p3, @p4, @p5, @p6, 1, 'LAB', 'Blood Urea', '2024-03-03 08:00')", NewKey("IN"), NewKey("IN"), NewKey("IN"), s.OpnKey, s.IpNo, s.PtNo, s.DoCode)
        ' Paracetamol is dated 02/03 and Insulin 03/03, which the date-range test relies on. Only
        ' Insulin is marked 'true' with 'Post-Op', which puts it in the post-op print.
        Sql("INSERT INTO ipprescription VALUES (@p0, @p2, @p3, @p4, @p5, '2024-03-02 10:20', 'IT1', 'Paracetamol 500', '1', 'TABLET', 'TID', 5, 'Days', 15, 2, NULL, NULL), " &
            "(@p1, @p2, @p3, @p4, @p5, '2024-03-03 09:00', 'IT2', 'Insulin Regular', '0', 'UNIT', NULL, 3, 'Days', 1, 5, 'true', 'Post-Op')", NewKey("PR"), NewKey("PR"), s.OpnKey, s.IpNo, s.PtNo, s.DoCode)
        ' Both dose lines belong to item IT2 of this consultation: 6 units at 08:00 AM and 4 at
        ' 08:00 PM, printed in that order.
        Sql("INSERT INTO ipprescriptiondose VALUES (@p0, @p2, 'IT2', '6', @p3, 'Units', NULL, '08:00 AM'), (@p1, @p2, 'IT2', '4', @p3, 'Units', NULL, '08:00 PM')", NewKey("MA"), NewKey("MB"), s.IpNo, s.OpnKey)
        ' The drug allergy fills the generic and item columns, and the 'X' row fills the type and
        ' other-allergy columns. Each list is numbered from 1.
        Sql("INSERT INTO allergies (al_slno, pt_no, al_type, genericname, medicineitem, algytype, otherallergy) VALUES (@p0, @p2, 'D', 'PENICILLIN', 'AMOXIL', NULL, NULL), (@p1, @p2, 'X', NULL, NULL, 'FOOD', 'PEANUTS')", NewKey("AL"), NewKey("AL"), s.PtNo)
        Return s
    End Function

    ''' <summary>
    ''' Builds the print preview URL from the page name and query, and strips the html to plain text
    ''' for the Contains checks.
    ''' </summary>
    Private Shared Function Print(ByVal page As String, ByVal query As String) As String
        Return PlainText(GetPage("/EMR/PrintPreview.aspx?Page=" & page & query))
    End Function

    <Fact>
    Public Sub IpInvestigationDetailsPrintsTheOrdersByDateThePrescriptionsTheAdviceAndTheAllergies()
        Dim s As Stay = AdmitWithOrders("Walk twice a day")
        Dim text As String = Print("IPINVESTIGATIONDETAILS", s.Query & "&Type=All")
        Assert.Contains("Iris Inpatient", text)
        Assert.Contains("Ward Walker MBBS MD", text)
        Assert.Contains("Admitted 01/03/2024 09:30:00 AM", text)
        ' Each date heads its own group once, so 02/03 lists two orders and 03/03 lists one.
        Assert.Matches("02/03/2024 LAB 10:15:00 AM 1 Serum Sodium X-RAY 11:00:00 AM 1 Chest PA View 03/03/2024 LAB 08:00:00 AM 1 Blood Urea", text)
        ' Upper-case values from the database print title-cased, e.g. 'TABLET' as "Tablet".
        Assert.Contains("1 Paracetamol 500 1 Tablet TID Continue", text)
        ' The dose quantities 6 and 4 print after the name, then each dose line with its time and
        ' unit.
        Assert.Contains("2 Insulin Regular 6 4 Unit 08:00 AM 6 Units 08:00 PM 4 Units Stat", text)
        Assert.Contains("Other Advices Walk twice a day", text)
        ' The generic name prints with the brand in brackets, both title-cased.
        Assert.Contains("1. Penicillin (Amoxil)", text)
        Assert.Contains("1. Food (Peanuts)", text)
    End Sub

    <Fact>
    Public Sub IpPrescriptionsOfType5ListNoInvestigationsAndNoEmptyAdvice()
        Dim s As Stay = AdmitWithOrders()
        ' Type=5 limits the slip to prescriptions, with no investigation section.
        Dim text As String = Print("IPPRESCRIPTIONS", s.Query & "&Type=5")
        Assert.Contains("Prescription Details", text)
        Assert.Contains("Paracetamol 500", text)
        Assert.DoesNotContain("Investigation Details", text)
        Assert.DoesNotContain("Serum Sodium", text)
        ' AdmitWithOrders without advice stores NULL, and a NULL advice leaves out the whole
        ' heading.
        Assert.DoesNotContain("Other Advices", text)
    End Sub

    <Fact>
    Public Sub CpoeMedicinesIpListsOnlyTheRequestedTypeAndNoPrescriptions()
        Dim s As Stay = AdmitWithOrders()
        ' Type=1 keeps the two LAB orders, whose type column is 1, and drops the X-RAY (2).
        ' Prescriptions are not listed at all.
        Dim text As String = Print("CPOEMEDICINESIP", s.Query & "&Type=1")
        Assert.Contains("Serum Sodium", text)
        Assert.Contains("Blood Urea", text)
        Assert.DoesNotContain("Chest PA View", text)
        Assert.DoesNotContain("Paracetamol", text)
    End Sub

    <Fact>
    Public Sub WithoutPrescriptionsTheSlipSaysSoAndAnUnknownDoctorPrintsNoSlip()
        Dim s As Stay = Admit(Nothing)
        ' Admit alone gives a consultation but no prescriptions.
        Assert.Contains("Prescriptions not found", Print("IPPRESCRIPTIONS", s.Query & "&Type=All"))
        ' A doctor code that matches no doctor prints no patient header, although the patient and
        ' the admission exist.
        Dim text As String = Print("IPPRESCRIPTIONS", "&PT_NO=" & s.PtNo & "&IPNo=" & s.IpNo & "&DoCode=NODOCTOR&Type=All")
        Assert.DoesNotContain("Iris Inpatient", text)
    End Sub

    <Fact>
    Public Sub SortPostedBackWithADateRangeReloadsOnlyThatDaysOrdersAndPrescriptions()
        Dim s As Stay = AdmitWithOrders()
        Dim path As String = "/EMR/PrintPreview.aspx?Page=IPINVESTIGATIONDETAILS" & s.Query & "&Type=All"
        ' The first GET collects the form's hidden fields, such as ASP.NET view state, so the POST
        ' is taken as a postback of this page.
        Dim form As String = GetPage(path)
        Dim fields As New List(Of String)
        ' Only hidden inputs are posted, and name and value are read wherever they sit in the tag.
        For Each input As Match In Regex.Matches(form, "<input[^>]*type=""hidden""[^>]*>")
            Dim name As String = Regex.Match(input.Value, "name=""([^""]*)""").Groups(1).Value
            ' Each value is html-decoded from its attribute, then percent-encoded for the form
            ' body.
            Dim value As String = Net.WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value)
            ' Setting __EVENTTARGET to btSort makes the postback look as if the sort button raised
            ' it.
            If name = "__EVENTTARGET" Then value = "btSort"
            ' A range from 02/03/2024 to 02/03/2024 keeps that day's two orders and Paracetamol,
            ' and drops Blood Urea and Insulin, both dated 03/03.
            If name = "hidFdte" OrElse name = "hidTdte" Then value = "02/03/2024"
            fields.Add(name & "=" & Uri.EscapeDataString(value))
        Next
        Dim text As String
        ' Sends the joined fields as the POST body to the same path; the reader is disposed
        ' together with the response.
        Using response As Net.HttpWebResponse = Send(path, method:="POST", body:=String.Join("&", fields)), reader As New IO.StreamReader(response.GetResponseStream())
            text = PlainText(reader.ReadToEnd())
        End Using
        ' The chosen range is echoed in the heading.
        Assert.Contains("from &nbsp; 02/03/2024 &nbsp; to &nbsp; 02/03/2024", text)
        Assert.Contains("Serum Sodium", text)
        Assert.Contains("Chest PA View", text)
        Assert.Contains("Paracetamol 500", text)
        Assert.DoesNotContain("Blood Urea", text)
        Assert.DoesNotContain("Insulin Regular", text)
    End Sub

    <Fact>
    Public Sub PreDischargeSummaryPrintsTheSummarySurgeryAndAdvice()
        Dim s As Stay = AdmitWithOrders("Review in a week")
        ' The template rows are shared by all tests, so ON CONFLICT DO NOTHING keeps a repeat
        ' insert from failing. Their labels head the summary sections.
        Sql("INSERT INTO clinicalsummarytemplate VALUES (1, 'Chief Complaints', 'CHIEFCOMPLAINTS'), (2, 'Hospital Course', 'HOSPITALCOURSE') ON CONFLICT DO NOTHING")
        ' The chiefcomplaints and hospitalcourse columns carry the texts printed after the
        ' matching template labels.
        Sql("INSERT INTO clinicalsummary (cs_slno, ip_no, pt_no, do_code, entry_date, chiefcomplaints, hospitalcourse) VALUES (@p0, @p1, @p2, @p3, '2024-03-04', 'Fever for three days', 'Recovered on antibiotics')", NewKey("CS"), s.IpNo, s.PtNo, s.DoCode)
        ' Positional insert of date, surgery name, findings, procedure and diagnosis.
        Sql("INSERT INTO otsurgery VALUES (@p0, @p1, @p2, @p3, '2024-03-03 14:00', 'Appendicectomy', 'Inflamed appendix', 'Laparoscopic removal', 'Acute appendicitis')", NewKey("OT"), s.IpNo, s.PtNo, s.DoCode)
        Dim text As String = Print("PREDISCHARGESUMMARY", s.Query)
        Assert.Contains("Chief Complaints : Fever for three days Hospital Course : Recovered on antibiotics", text)
        Assert.Contains("Surgery Date : 03/03/2024 02:00:00 PM Surgery Name : Appendicectomy Operative Findings : Inflamed appendix", text)
        ' The discharge summary prints a shorter row per prescription than the investigation slip,
        ' without the dose lines.
        Assert.Contains("1 Paracetamol 500 TID 5 15 Continue 2 Insulin Regular 3 1 Stat", text)
        Assert.Contains("Other Advices Review in a week", text)
    End Sub

    <Fact>
    Public Sub PreDischargeWithoutAConsultationAdvisesTheLatestConsultationsPrescriptions()
        Dim s As Stay = Admit(Nothing, consult:=False)
        ' With no ipconsult row, the two prescriptions hang on keys OpnKey - 1 and OpnKey. Only
        ' the later one, which also has the higher key, is expected in the print.
        Sql("INSERT INTO ipprescription (presc_slno, opn_key, ip_no, pt_no, do_code, prescdate, medicinename, status) VALUES (@p0, @p2, @p4, @p5, @p6, '2024-03-02', 'Old Syrup', 2), (@p1, @p3, @p4, @p5, @p6, '2024-03-04', 'New Tablet', 2)",
            NewKey("PR"), NewKey("PR"), s.OpnKey - 1, s.OpnKey, s.IpNo, s.PtNo, s.DoCode)
        Dim text As String = Print("PREDISCHARGESUMMARY", s.Query)
        Assert.Contains("1 New Tablet", text)
        Assert.DoesNotContain("Old Syrup", text)
        ' No otsurgery row exists, so the surgery section is left out.
        Assert.DoesNotContain("Surgery Details", text)
    End Sub

    ''' <summary>
    ''' Builds a discharge summary with text advice, two medicines, a principal and a secondary
    ''' diagnosis, and one tabular advice. The insulin is multi-frequency with one dose line.
    ''' Returns the summary's serial number so a test can add rows to it.
    ''' </summary>
    Private Shared Function Discharge(ByVal s As Stay) As Long
        Dim dsSlno As Long = NewNumber()
        ' Positional insert; the last column holds the advice text that the slip prints under
        ' "Other Advices".
        Sql("INSERT INTO dischargesummary VALUES (@p0, @p1, @p2, NULL, NULL, 'Review after one week')", dsSlno, s.IpNo, s.PtNo)
        ' Both medicines share one prescdate, so they fall under one date-time heading. The
        ' insulin's multifrequency 'Y' makes its dose lines print in place of a frequency.
        Sql("INSERT INTO dischargemedicine (dm_slno, ds_slno, ip_no, pt_no, itemcode, medicinename, dosage, uom, frequency, route, period, periodtypedesc, total_qty, remarks, multifrequency, prescdate) VALUES " &
            "(@p0, @p2, @p3, @p4, 'IT1', 'Cefixime 200', '1', 'Tab', 'BD', 'Oral', 5, 'Days', 10, 'After food', 'N', '2024-03-05 09:00'), " &
            "(@p1, @p2, @p3, @p4, 'IT2', 'Insulin Glargine', '0', 'Units', NULL, 'SC', 10, 'Days', 1, 'At bedtime', 'Y', '2024-03-05 09:00')", NewKey("DA"), NewKey("DB"), dsSlno, s.IpNo, s.PtNo)
        ' The single dose line for IT2: 10 Units at Night for 10 Days.
        Sql("INSERT INTO dischargemedicinedose VALUES (@p0, @p1, @p2, 'IT2', '10', 'Night', '10', 'Days')", NewKey("DD"), dsSlno, s.IpNo)
        ' The fourth and fifth values are 1, 1 for appendicitis and 2, 0 for diabetes. The print
        ' puts the first row under Principal and the second under Secondary.
        Sql("INSERT INTO dischargediagnosis VALUES (@p0, @p2, @p3, 1, 1, 'K35.8', 'Acute appendicitis'), (@p1, @p2, @p3, 2, 0, 'E11.9', 'Type 2 diabetes')", NewKey("DG"), NewKey("DG"), dsSlno, s.PtNo)
        ' One tabular advice row, shown only when TabularOtherAdv=Y.
        Sql("INSERT INTO dischargeotheradvice VALUES (@p0, 1, @p1, 'Steam inhalation', 0, 'TID', 'Inhaled', 'As needed', 3, 'Days')", dsSlno, s.IpNo)
        Return dsSlno
    End Function

    <Fact>
    Public Sub DischargePrescriptionPrintsTheMedicinesByDateAndTimeDiagnosesAndTheAdviceAsTextOrAsATable()
        Dim s As Stay = Admit(Nothing)
        Dim dsSlno As Long = Discharge(s)
        Dim text As String = Print("DISCHARGEPRESCRIPTION", s.Query)
        Assert.Contains("05/03/2024 09:00:00 AM 1 Cefixime 200 1 Tab BD Oral 5 Days 10 After food", text)
        ' The insulin row shows its dose line "10 Units Night 10Days" where the frequency would
        ' be, then route, period, quantity and remarks.
        Assert.Contains("2 Insulin Glargine 10 Units Night 10Days SC 10 Days 1 At bedtime", text)
        Assert.Contains("Other Advices Review after one week", text)
        ' \S+ allows one token between the heading and the code.
        Assert.Matches("Principal Diagnosis \S+ K35.8 - Acute appendicitis Secondary Diagnosis E11.9 - Type 2 diabetes", text)
        ' TabularOtherAdv=Y prints the advice table instead of the free text.
        Dim tabular As String = Print("DISCHARGEPRESCRIPTION", s.Query & "&TabularOtherAdv=Y")
        Assert.Contains("1 Steam inhalation TID Inhaled As needed 3Days", tabular)
        Assert.DoesNotContain("Review after one week", tabular)
        ' A second dose line for the same insulin, 0 Units in the Morning; the print is expected
        ' to show "0 Units" after the name.
        Sql("INSERT INTO dischargemedicinedose VALUES (@p0, @p1, @p2, 'IT2', '0', 'Morning', '10', 'Days')", NewKey("DD"), dsSlno, s.IpNo)
        ' Two medicines with the same new time go under one heading and continue the numbering as
        ' 3 and 4.
        Sql("INSERT INTO dischargemedicine (dm_slno, ds_slno, ip_no, pt_no, itemcode, medicinename, multifrequency, prescdate) VALUES (@p0, @p2, @p3, @p4, 'IT4', 'Zinc', 'N', '2024-03-06 10:00'), " &
            "(@p1, @p2, @p3, @p4, 'IT5', 'Iron', 'N', '2024-03-06 10:00')", NewKey("DA"), NewKey("DB"), dsSlno, s.IpNo, s.PtNo)
        Dim later As String = Print("DISCHARGEPRESCRIPTION", s.Query)
        Assert.Contains("2 Insulin Glargine 0 Units ", later)
        Assert.Contains("06/03/2024 10:00:00 AM 3 Zinc 4 Iron", later)
        ' A single match shows that the shared 10:00 time heads both new medicines just once.
        Assert.Single(Regex.Matches(later, "10:00:00 AM"))
    End Sub

    <Fact>
    Public Sub PostOpOrdersListOnlyThePostOpPrescriptionsOrSayNoneWereFound()
        Dim s As Stay = AdmitWithOrders()
        ' A second post-op prescription on the same consultation, with one dose line of 0 Vials.
        Sql("INSERT INTO ipprescription VALUES (@p0, @p1, @p2, @p3, @p4, '2024-03-03 09:30', 'IT3', 'Heparin', '1', 'VIAL', NULL, 2, 'Days', 2, 5, 'true', 'Post-Op')", NewKey("PR"), s.OpnKey, s.IpNo, s.PtNo, s.DoCode)
        Sql("INSERT INTO ipprescriptiondose VALUES (@p0, @p1, 'IT3', '0', @p2, 'Vials', NULL, '06:00 AM')", NewKey("MC"), s.IpNo, s.OpnKey)
        Dim text As String = Print("POSTOPORDERS", s.Query)
        ' Heparin is numbered 2, after the post-op insulin; Paracetamol, which is not post-op, is
        ' left out.
        Assert.Contains("2 Heparin 1 Vial 06:00 AM 0 Vials 2 Days 2 Stat", text)
        Assert.Contains("03/03/2024 09:00:00 AM 1 Insulin Regular 6 4 Unit 08:00 AM 6 Units 08:00 PM 4 Units 3 Days 1 Stat", text)
        Assert.DoesNotContain("Paracetamol", text)
        ' A fresh admission has no post-op prescriptions.
        Assert.Contains("Post Op Orders not found", Print("POSTOPORDERS", Admit(Nothing).Query))
    End Sub

    <Fact>
    Public Sub AdmissionHistoryPrintsTheVisitsHistory()
        Dim s As Stay = Admit(Nothing)
        ' The row is keyed by patient, visit 'V1' and 'OP', which the page query matches with
        ' VisitNo and OPIP.
        Sql("INSERT INTO admissionhistory (pt_no, visit_no, op_ip, do_code, ahc_complaints, ahc_history, ahn_pulse, ahn_sbp, ahn_dbp, ahc_eddate, ahc_plan, ahn_cost, bdc_no) " &
            "VALUES (@p0, 'V1', 'OP', @p1, 'Severe abdominal pain', 'No prior surgery', 88, 120, 80, '2024-03-01 08:00', 'Admit for surgery', '25000', 'B-12')", s.PtNo, s.DoCode)
        Dim text As String = Print("ADMISSIONHISTORY", s.Query & "&VisitNo=V1&OPIP=OP")
        Assert.Contains("Date 01/03/2024 08:00:00 AM", text)
        Assert.Contains("Bed B-12", text)
        Assert.Contains("Complaints Severe abdominal pain History No prior surgery", text)
        ' Pulse and the systolic and diastolic pressures print as "Pulse 88 BP 120/80".
        Assert.Contains("Pulse 88 BP 120/80", text)
        Assert.Contains("Plan Admit for surgery", text)
        ' "Prepared by" shows the name of the doctor in do_code.
        Assert.Contains("Estimated cost 25000 Prepared by Ward Walker", text)
    End Sub

    Private Shared Function ErVisit(ByVal withSummary As Boolean) As Stay
        Dim s As Stay = Admit(Nothing)
        ' The ER visit 'VER' is an outpatient consultation with the stay's keys; its doctorcode
        ' supplies the attending doctor.
        Sql("INSERT INTO opconsult (opnkey, visitslno, patientno, doctorcode, mh_code) VALUES (@p0, 'VER', @p1, @p2, 'TH')", s.OpnKey, s.PtNo, s.DoCode)
        If withSummary Then
            ' followupappreq 'Y' and medicationinstruction 'N' print as Yes and No, and the
            ' missing diet instruction as NA. Transport mode '4' is expected to print as
            ' "Ambulance".
            Sql("INSERT INTO erdischarge (odc_slno, do_code, pt_no, visitno, mh_code, odc_disdate, odc_comorbid, odc_findings, odc_followupappreq, odc_medicationinstruction, odc_transportationmode) " &
                "VALUES (@p0, @p1, @p2, 'VER', 'TH', '2024-03-06 18:45', 'Hypertension', 'Fracture left radius', 'Y', 'N', '4')", NewKey("ER"), s.DoCode, s.PtNo)
        End If
        ' The time of the ERASSESSMENT note, 14:10, is what the summary prints as the arrival.
        Sql("INSERT INTO nursenotes VALUES (@p0, @p1, 'VER', 'ERASSESSMENT', '2024-03-06 14:10')", s.OpnKey, s.PtNo)
        ' Two examination entries, of which only chief complaints is expected in the print.
        Sql("INSERT INTO compexam VALUES (@p0, @p2, 10, 'chief complaints', 'Pain in left forearm', NULL, NULL), (@p1, @p2, 10, 'family history', 'Not relevant', NULL, NULL)", NewKey("CE"), NewKey("CE"), s.OpnKey)
        Sql("INSERT INTO diagnosis VALUES (@p0, @p1, @p2, 1, 0, 'S52.5', 'Fracture of radius')", NewKey("DG"), s.PtNo, s.OpnKey)
        ' Medication ordered at 14:20 and given at 14:25.
        Sql("INSERT INTO ermedication VALUES (@p0, @p1, '2024-03-06 14:20', 'INJ TRAMADOL', '50', 'mg', 'IV', @p2, '2024-03-06 14:25', 'TESTUSER', NULL)", NewKey("EM"), s.OpnKey, s.DoCode)
        ' Infusion started at 14:35 and ended at 15:05.
        Sql("INSERT INTO erinfusion VALUES (@p0, @p1, '2024-03-06 14:30', 'Normal Saline', '30 min', 'None', @p2, '14:35', '15:05', NULL, 'TESTUSER')", NewKey("EI"), s.OpnKey, s.DoCode)
        Return s
    End Function

    <Fact>
    Public Sub ErDischargeSummaryPrintsTheVisitItsTreatmentAndOnlyTheChosenNotes()
        Dim s As Stay = ErVisit(True)
        Dim text As String = Print("EMR_ERDISCHARGESUMMARY", "&PT_NO=" & s.PtNo & "&DoCode=" & s.DoCode & "&visitno=VER")
        Assert.Contains("Attending doctor Ward Walker", text)
        ' Times here print in 24-hour form, unlike the inpatient slips.
        Assert.Contains("Arrived 06/03/2024 14:10:00", text)
        Assert.Contains("Discharged 06/03/2024 18:45:00", text)
        Assert.Contains("Co-morbidities Hypertension Significant findings Fracture left radius", text)
        Assert.Contains("Principal Diagnosis S52.5 - Fracture of radius", text)
        Assert.Contains("06/03/2024 14:30 Normal Saline 30 min None Ward Walker 14:35 15:05 &nbsp; test user", text)
        Assert.Contains("06/03/2024 14:20:00 Inj Tramadol 50 mg IV Ward Walker 06/03/2024 14:25 test user", text)
        Assert.Contains("Follow-up appointment Yes Instructions on medication No Instructions on diet NA", text)
        Assert.Contains("Mode of transport Ambulance", text)
        Assert.Contains("chief complaints Pain in left forearm", text)
        ' The family history entry exists but is not printed.
        Assert.DoesNotContain("family history", text)
        Assert.Contains("Test Hospital", text)
    End Sub

    <Fact>
    Public Sub ErDischargeSummaryWithoutASummaryLeavesNoFieldOrPlaceholder()
        Dim s As Stay = ErVisit(False)
        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=EMR_ERDISCHARGESUMMARY&PT_NO=" & s.PtNo & "&DoCode=" & s.DoCode & "&visitno=VER")
        Dim text As String = PlainText(html)
        Assert.Contains("Attending doctor Ward Walker", text)
        ' Without an erdischarge row, the discharge date cell is hidden and empty.
        Assert.Contains("<td style=""display:none;"">Discharged</td><td style=""display:none;""></td>", html)
        ' Four rows for follow-up, instructions and home care are hidden.
        Assert.Equal(4, System.Text.RegularExpressions.Regex.Matches(html, "<tr style=""display:none;""><td>(Follow-up|Instructions|Home care)").Count)
        Assert.DoesNotContain("Pain in left forearm", text)
        Assert.DoesNotContain("Hypertension", text)
        ' No word in square brackets may remain in the text.
        Assert.DoesNotMatch("\[\w+\]", text)
        ' The query still passes s.DoCode, so this shows that the attending doctor comes from the
        ' consultation's doctorcode; an unknown code leaves the name blank.
        Sql("UPDATE opconsult SET doctorcode = 'NODOCTOR' WHERE opnkey = @p0", s.OpnKey)
        Assert.Contains("Attending doctor Arrived", Print("EMR_ERDISCHARGESUMMARY", "&PT_NO=" & s.PtNo & "&DoCode=" & s.DoCode & "&visitno=VER"))
    End Sub
End Class
