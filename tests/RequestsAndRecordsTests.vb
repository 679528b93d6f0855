Imports System.Net

''' <summary>Reference request, electroneurophysiology, MRI and microbiology requests and the anaesthesia record.</summary>
Public Class RequestsAndRecordsTests
    ''' <summary>
    ''' The HTML check-mark entity. PlainText does not decode entities, so ticked boxes show up in
    ''' the text as this literal string.
    ''' </summary>
    Private Const Tick As String = "&#10004;"


    ''' <summary>A patient with an admission (returned in ipNo) and two doctors (returned in doctors).</summary>
    Private Shared Function Patient(ByRef ipNo As String, ByRef doctors As String()) As String
        Dim ptNo As String = NewKey("PT")
        ipNo = NewKey("IP")
        doctors = {NewKey("D"), NewKey("D")}
        Sql("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptd_dob) VALUES (@p0, 'ERIN REQUESTED', 'F', '1980-02-03')", ptNo)
        Sql("INSERT INTO doctor (do_code, salutation, docname, docqualification, docspeciality, departmentname) VALUES " &
            "(@p0, 'Dr', 'Asker', 'MBBS', 'Medicine', 'General Medicine'), (@p1, 'Dr', 'Answerer', 'MD', 'Neurology', 'Neuro Sciences')", doctors(0), doctors(1))
        Sql("INSERT INTO ipadmission (ip_no, pt_no, ipd_date, nsc_desc, bdc_no) VALUES (@p0, @p1, '2024-03-01 09:30', 'Ward Seven', 'B-12')", ipNo, ptNo)
        Return ptNo
    End Function

    ''' <summary>
    ''' The query goes after "?" with no leading "?". Only the flattened text is returned, so
    ''' raw-HTML checks must call GetPage themselves.
    ''' </summary>
    Private Shared Function Print(ByVal query As String) As String
        Return PlainText(GetPage("/EMR/PrintPreview.aspx?" & query))
    End Function

    ''' <summary>
    ''' Positional insert of serial, patient, requesting doctor, 'OP', referred doctor, urgency code
    ''' 'U', remarks, request date, a timestamp and the reply. If(reply, ...) turns a Nothing reply
    ''' into DBNull, so Npgsql stores NULL.
    ''' </summary>
    Private Shared Function ReferenceRequest(ByVal ptNo As String, ByVal doctors As String(), ByVal reply As String) As Long
        ' NewNumber moves up by 10 from a seed taken from the clock, so serials from earlier runs
        ' are not reused.
        Dim slNo As Long = NewNumber()
        Sql("INSERT INTO visitrequest VALUES (@p0, @p1, @p2, 'OP', @p3, 'U', 'Please review headaches', '2024-03-05', '2024-03-06 14:15', @p4)",
            slNo, ptNo, doctors(0), doctors(1), If(reply, CObj(DBNull.Value)))
        Return slNo
    End Function

    <Fact>
    Public Sub ReferenceRequestPrintsTheRequestAndTheReply()
        Dim ipNo As String = Nothing, doctors As String() = Nothing
        Dim ptNo As String = Patient(ipNo, doctors)
        Dim slNo As Long = ReferenceRequest(ptNo, doctors, "Seen, MRI advised")
        Dim text As String = Print("Page=REFERENCEREQUEST&PT_NO=" & ptNo & "&DoCode=" & doctors(0) & "&VrqSlno=" & slNo)
        Assert.Contains("Erin Requested", text)
        Assert.Contains("Requested by Asker (" & doctors(0) & "), General Medicine Referred to Answerer, Neuro Sciences", text)
        ' Stored code 'U' is expected to put the tick between "Routine" and "Urgent".
        Assert.Contains("Routine " & Tick & " Urgent Emergency", text)
        Assert.Contains("Remarks Please review headaches", text)
        ' The date comes from the 2024-03-05 column and the time from the 14:15 timestamp, giving
        ' "05/03/2024 02:15 PM".
        Assert.Contains("Requested 05/03/2024 02:15 PM to Answerer", text)
        Assert.Contains("Reply Seen, MRI advised", text)
        ' The reply line repeats that date and time and ends with the referred doctor's code.
        Assert.Contains("Replied 05/03/2024 02:15 PM Answerer " & doctors(1), text)
    End Sub

    <Fact>
    Public Sub AnUnansweredReferenceRequestForAnAdmissionPrintsWardAndBedButNoReplyingDoctor()
        Dim ipNo As String = Nothing, doctors As String() = Nothing
        Dim ptNo As String = Patient(ipNo, doctors)
        Dim slNo As Long = ReferenceRequest(ptNo, doctors, Nothing)
        ' Passing IPNo makes the page show the admission's ward and bed.
        Dim text As String = Print("Page=REFERENCEREQUEST&PT_NO=" & ptNo & "&DoCode=" & doctors(0) & "&VrqSlno=" & slNo & "&IPNo=" & ipNo)
        Assert.Contains("IP No " & ipNo & " Ward / Bed Ward Seven / B-12", text)
        Assert.Contains("Remarks Please review headaches", text)
        ' With a NULL reply, the referred doctor's code must not appear anywhere on the page.
        Assert.DoesNotContain(doctors(1), text)
    End Sub

    <Fact>
    Public Sub ElectroNeurophysiologyForAnAdmissionPrintsTheRequestFiledUnderItsIPNumber()
        Dim ipNo As String = Nothing, doctors As String() = Nothing
        Dim ptNo As String = Patient(ipNo, doctors)
        Dim enCode As Long = NewNumber()
        ' Patient type 'I'. The flags nerve2, nerve7 and eeg are 'Y' and poten1 is 'N'; all other
        ' flags are left NULL.
        Sql("INSERT INTO electroneuro (en_code, pt_no, visit_no, do_code, pat_type, medication, diagnosis, nerve2, nerve7, poten1, eeg) " &
            "VALUES (@p0, @p1, @p2, @p3, 'I', 'Pregabalin 75mg', 'Peripheral neuropathy', 'Y', 'Y', 'N', 'Y')", enCode, ptNo, ipNo, doctors(0))
        Dim text As String = Print("Page=ELECTRONEURO&PT_NO=" & ptNo & "&DoCode=" & doctors(0) & "&IPNo=" & ipNo & "&encode=" & enCode)
        ' The date shown is not seeded, so only its format is checked.
        Assert.Matches("Date \d\d/\d\d/\d{4} \d\d:\d\d:\d\d [AP]M Consultation", text)
        Assert.Contains("Ward / Bed Ward Seven / B-12", text)
        Assert.Contains("Patient type IP Requested by Asker (" & doctors(0) & ")", text)
        Assert.Contains("Medication Pregabalin 75mg", text)
        Assert.Contains("Diagnosis Peripheral neuropathy", text)
        ' Unticked boxes print non-breaking-space entities, while 'Y' boxes print the tick after
        ' their number.
        Assert.Contains("Nerve conduction 1 &nbsp;&nbsp;&nbsp; 2 " & Tick & " 3", text)
        ' poten1 'N' is expected to print the same as an unset box.
        Assert.Contains("7 " & Tick & " Evoked potentials 1 &nbsp;&nbsp;&nbsp;", text)
        Assert.Contains(Tick & " EEG", text)
    End Sub

    <Fact>
    Public Sub MRIRequestFormPrintsTheRequestAndItsStudiesByType()
        Dim ipNo As String = Nothing, doctors As String() = Nothing
        Dim ptNo As String = Patient(ipNo, doctors)
        Dim slNo As Long = NewNumber()
        ' Positional insert of serial, patient, doctor, visit V1, diagnosis, history, requested
        ' 2024-03-05, date 2024-03-04, appointment, implants flag 'Y' and remarks.
        Sql("INSERT INTO mrirequest VALUES (@p0, @p1, @p2, 'V1', 'Suspected disc prolapse', 'Back pain', '2024-03-05', '2024-03-04', '2024-03-10 10:00', 'Y', 'Whole spine screening')", slNo, ptNo, doctors(0))
        ' Study types R, S and O are expected under the routine, special and other headings.
        Sql("INSERT INTO mristudy VALUES (@p0, 'R', 'LUMBAR SPINE'), (@p0, 'R', 'BRAIN PLAIN'), (@p0, 'S', 'MR ANGIOGRAM'), (@p0, 'O', 'CARDIAC MRI')", slNo)
        ' The request is selected by patient, doctor and visit, not by its serial.
        Dim text As String = Print("Page=MRIREQUESTFORM&PT_NO=" & ptNo & "&DoCode=" & doctors(0) & "&VisitNo=V1")
        Assert.Contains("Date 04/03/2024 Requested 05/03/2024 Appointment 10/03/2024 10:00:00 AM", text)
        Assert.Contains("Diagnosis Suspected disc prolapse History Back pain Metallic implants Yes", text)
        ' Upper-case names print in title case, and routine studies come out alphabetically (Brain
        ' Plain before Lumbar Spine, the reverse of their insert order). The remarks follow the
        ' routine list.
        Assert.Contains("Routine studies Brain Plain Lumbar Spine Whole spine screening Special studies Mr Angiogram Other studies Cardiac Mri", text)
    End Sub

    Private Shared Function MicroRequest(ByVal ptNo As String, ByVal ipNo As String, ByVal visitNo As String, ByVal notes As String) As Long
        Dim slNo As Long = NewNumber()
        ' A Nothing ipNo, visitNo or notes is stored as NULL, so a request can belong to an
        ' admission or to a visit. Type 'E' prints as "Emergency". The last two values are the
        ' request time and the visit date.
        Sql("INSERT INTO microrequest VALUES (@p0, 'MB', @p1, @p2, @p3, 'E', @p4, 'Ceftriaxone', '2024-03-05 08:20', '2024-03-04 10:00')",
            slNo, ptNo, If(ipNo, CObj(DBNull.Value)), If(visitNo, CObj(DBNull.Value)), If(notes, CObj(DBNull.Value)))
        Return slNo
    End Function

    <Fact>
    Public Sub MicrobiologyRequestPrintsItsSpecimensGroupedByType()
        Dim ipNo As String = Nothing, doctors As String() = Nothing
        Dim ptNo As String = Patient(ipNo, doctors)
        Dim slNo As Long = MicroRequest(ptNo, Nothing, "V1", "Fever spikes")
        ' Specimens are grouped by type and numbered across the groups, so the urine culture is 3.
        Sql("INSERT INTO microspecimen (pr_slno, specimentype, description, pmc_remarks) VALUES (@p0, 'Blood', 'BLOOD CULTURE', 'Two sets'), (@p0, 'Blood', 'BLOOD SMEAR', NULL), (@p0, 'Urine', 'URINE CULTURE', 'Midstream')", slNo)
        ' A special-type row forms its own group and continues the numbering at 4.
        Sql("INSERT INTO microspecimen (pr_slno, specialtype, specialdesc, pmc_remarks) VALUES (@p0, 'Fungal', 'FUNGAL STAIN', 'KOH')", slNo)
        ' The doctor's settings supply the consultation type and OPD number that appear after
        ' "Consultation".
        Sql("INSERT INTO doctorsettings (do_code, drconsulttype, directopdnumber) VALUES (@p0, 'Walk-in', 'OPD-7')", doctors(0))
        Dim text As String = Print("Page=EMRMICROBIOLOGY&PT_NO=" & ptNo & "&DoCode=" & doctors(0) & "&VisitNo=V1&prslno=" & slNo)
        ' "Visit Date" comes from the last timestamp and "Requested" from the 08:20 timestamp.
        Assert.Contains("Visit Date 04/03/2024 10:00:00 AM Consultation Walk-in OPD-7 Request type Emergency Requested 05/03/2024 08:20 AM", text)
        Assert.Contains("Clinical notes Fever spikes Antibiotics Ceftriaxone", text)
        Assert.Contains("Blood 1 Blood Culture Two sets 2 Blood Smear Urine 3 Urine Culture Midstream", text)
        Assert.Contains("Fungal 4 Fungal Stain KOH", text)
    End Sub

    <Fact>
    Public Sub MicrobiologyRequestFromTheWardPrintsTheAdmissionDateAndOnlyThatAdmissionsSpecimens()
        Dim ipNo As String = Nothing, doctors As String() = Nothing
        Dim ptNo As String = Patient(ipNo, doctors)
        ' Both MicroRequest calls run while the arguments are evaluated, before Sql executes. The
        ' first request is tied to the admission and the second to visit V1, and each gets one
        ' specimen.
        Sql("INSERT INTO microspecimen (pr_slno, specimentype, description) VALUES (@p0, 'Sputum', 'SPUTUM AFB'), (@p1, 'Stool', 'STOOL CULTURE')",
            MicroRequest(ptNo, ipNo, Nothing, Nothing), MicroRequest(ptNo, Nothing, "V1", "Outpatient"))
        ' Callfrom=IP with IPNo selects the admission's request; no serial is passed.
        Dim text As String = Print("Page=EMRMICROBIOLOGY&PT_NO=" & ptNo & "&DoCode=" & doctors(0) & "&IPNo=" & ipNo & "&Callfrom=IP")
        Assert.Contains("Admit Date 01/03/2024 09:30:00 AM", text)
        ' NULL notes leave the "Clinical notes" label with nothing after it.
        Assert.Contains("Clinical notes Antibiotics", text)
        Assert.Contains("Sputum Afb", text)
        Assert.DoesNotContain("Stool", text)
    End Sub

    Private Shared Function AnaesthesiaRecord(ByVal ptNo As String, ByVal ipNo As String, ByVal doctors As String()) As Long
        Dim anCode As Long = NewNumber()
        Sql("INSERT INTO anaesthesiarecord (an_code, pt_no, ip_no, visit_no, an_date, thc_desc, npostatus, bloodloss, blood_unit, an_medicine) " &
            "VALUES (@p0, @p1, @p2, 'V1', '2024-03-07 07:45', 'OT-3', 'NPO 8 hours', '200', 'ml', 'Propofol <120mg>')", anCode, ptNo, ipNo)
        ' Parameters are @p0 record code, @p1 doctors(0) and @p2 doctors(1), so 'SU' gets
        ' doctors(1) and 'AS' gets doctors(0). The two 'AN' rows are expected joined as
        ' "General,Spinal".
        Sql("INSERT INTO anaesthesiadetail (an_code, det_type, do_code, as_desc, ai_desc, ai_size, src_desc) VALUES " &
            "(@p0, 'SU', @p2, NULL, NULL, NULL, NULL), (@p0, 'AS', @p1, NULL, NULL, NULL, NULL), (@p0, 'AN', NULL, 'General', NULL, NULL, NULL), " &
            "(@p0, 'AN', NULL, 'Spinal', NULL, NULL, NULL), (@p0, 'IM', NULL, NULL, 'ET tube', '7.5', NULL), (@p0, 'PR', NULL, NULL, NULL, NULL, 'Appendicectomy')",
            anCode, doctors(0), doctors(1))
        ' The later slot is inserted first, and the page is expected to list the slots by start
        ' time.
        Sql("INSERT INTO anaesthesiamonitoring (an_code, amd_timefrom, amd_timeto, amc_medication, amc_ecg, po_desc) VALUES " &
            "(@p0, '2024-03-07 08:15', '2024-03-07 08:30', NULL, 'N', 'Lithotomy'), (@p0, '2024-03-07 08:00', '2024-03-07 08:15', 'Fentanyl 100mcg', 'Y', 'Supine')", anCode)
        Return anCode
    End Function

    <Fact>
    Public Sub AnaesthesiaRecordPrintsTheRecordItsTeamMonitoringAndTheVisitsVitals()
        Dim ipNo As String = Nothing, doctors As String() = Nothing
        Dim ptNo As String = Patient(ipNo, doctors)
        Dim anCode As Long = AnaesthesiaRecord(ptNo, ipNo, doctors)
        Sql("INSERT INTO anaesthesiadetail (an_code, det_type, iv_desc) VALUES (@p0, 'IV', 'Cannula 18G')", anCode)
        ' The rows are inserted out of time order, and the page prints them by time, 08:05 before
        ' 08:20. Temperatures are stored as 37 and 37.5 and expected as 98.60 and 99.50, since 37
        ' × 9/5 + 32 = 98.6.
        Sql("INSERT INTO opvitals VALUES (@p0, 'V1', '2024-03-07 08:20', 37.5, 'F', 92, 18, 118, 76, 94, 97, 2), (@p0, 'V1', '2024-03-07 08:05', 37, 'F', 88, 16, 124, 82, 90, 98, 3)", ptNo)
        Dim text As String = Print("Page=ANASTHESIARECORD&PT_NO=" & ptNo & "&DoCode=" & doctors(0) & "&AnCode=" & anCode & "&VisitNo=V1&OPIP=OP")
        Assert.Contains("Date 07/03/2024 07:45:00 AM Theatre OT-3", text)
        Assert.Contains("Surgeon Answerer Anaesthesiologist Asker Procedure Appendicectomy Anaesthesia General,Spinal NPO status NPO 8 hours", text)
        Assert.Contains("Blood loss 200 ml", text)
        ' The angle brackets in the medicine are expected to come out HTML-encoded.
        Assert.Contains("Medicines Propofol &lt;120mg&gt;", text)
        Assert.Contains("1 ET tube 7.5", text)
        Assert.Contains("IV ACCESS & FLUIDS 1 Cannula 18G", text)
        Assert.Contains("08:00:00 AM to 08:15:00 AM Medication Fentanyl 100mcg", text)
        ' The monitoring slots head the timeline in start order, followed by INCISION.
        Assert.Contains("08:00:00 AM to 08:15:00 AM 08:15:00 AM to 08:30:00 AM INCISION", text)
        Assert.Contains("Position Supine Lithotomy", text)
        Assert.Contains("08:05:00 AM 08:20:00 AM Temperature(", text)
        Assert.Contains("F) 98.60 99.50 Pulse (/min) 88 92", text)
        Assert.Contains("BP (mm Hg) 124/82 118/76", text)
    End Sub

    <Fact>
    Public Sub AnaesthesiaRecordForAnAdmissionPrintsTheWardsVitals()
        Dim ipNo As String = Nothing, doctors As String() = Nothing
        Dim ptNo As String = Patient(ipNo, doctors)
        Dim anCode As Long = AnaesthesiaRecord(ptNo, ipNo, doctors)
        ' The 10:00 row is inserted before the 09:00 row, and the print is expected to list 09:00
        ' first, as the pulse and pH order shows.
        Sql("INSERT INTO ipvitals (ip_no, vtd_date, temperature, pulse, sbp, dbp, cvp, ph) VALUES (@p0, '2024-03-07 10:00', 37.9, 99, 127, 81, 7, 7.41), (@p0, '2024-03-07 09:00', 38.2, 104, 131, 85, 8, 7.38)", ipNo)
        Dim text As String = Print("Page=ANASTHESIARECORD&PT_NO=" & ptNo & "&DoCode=" & doctors(0) & "&AnCode=" & anCode & "&IPNO=" & ipNo & "&OPIP=IP")
        Assert.Contains("Theatre OT-3", text)
        Assert.Contains("Pulse (/min) 104 99", text)
        Assert.Contains("BP (mm Hg) 131/85 127/81", text)
        Assert.Contains("pH 7.38 7.41", text)
    End Sub

    <Fact>
    Public Sub ATemplateMarkedPDFFORMATAnswersThePrintoutAsAPdf()
        Dim ipNo As String = Nothing, doctors As String() = Nothing
        Dim ptNo As String = Patient(ipNo, doctors)
        Dim slNo As Long = ReferenceRequest(ptNo, doctors, "Seen")
        ' The template path climbs three levels from the test output folder to web/html, so this
        ' test edits the real template file.
        Dim template As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "web", "html", "ReferenceRequest.htm")
        Dim original As String = IO.File.ReadAllText(template)
        ' The marker comment placed before </body> is what makes the page answer with a PDF.
        IO.File.WriteAllText(template, original.Replace("</body>", "<!-- PDFFORMAT --></body>"))
        Try
            Using response As HttpWebResponse = Send("/EMR/PrintPreview.aspx?Page=REFERENCEREQUEST&PT_NO=" & ptNo & "&DoCode=" & doctors(0) & "&VrqSlno=" & slNo),
                  reader As New IO.StreamReader(response.GetResponseStream(), Text.Encoding.GetEncoding(1252))
                Assert.Equal("application/pdf", response.ContentType)
                ' The file name is ConsultationRequest_ followed by the patient number.
                Assert.Contains("ConsultationRequest_" & ptNo & ".pdf", response.Headers("content-disposition"))
                Dim pdf As String = reader.ReadToEnd()
                Assert.StartsWith("%PDF-", pdf)
                Assert.Contains("Please review headaches", pdf)
            End Using
        Finally
            ' The template is restored in Finally, so later tests see the unmarked file even when
            ' an assertion fails.
            IO.File.WriteAllText(template, original)
        End Try
    End Sub
End Class
