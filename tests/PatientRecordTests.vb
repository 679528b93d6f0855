Imports System.Net

Public Class PatientRecordTests
    ''' <summary>
    ''' Adds only a patient, born on the same day as the first vaccine below, with no doctor row.
    ''' </summary>
    Private Shared Function NewPatient(ByVal name As String) As String
        Dim ptNo As String = NewKey("PT")
        Sql("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptd_dob) VALUES (@p0, @p1, 'M', '2019-06-01')", ptNo, name)
        Return ptNo
    End Function

    <Fact>
    Public Sub ImmunizationPrintsTheVaccinesOfTheTypeButNotTheOptionalOnesUnlessAsked()
        Dim ptNo As String = NewPatient("DAN IMMUNE")
        ' Three NAT vaccines numbered 1 to 3, and only the third has its first boolean set to
        ' true. The expected output treats that third vaccine as optional. Names are stored in
        ' lower case and expected in upper case, with dates printed as day/month/year.
        Sql("INSERT INTO immunization VALUES (@p0, 'NAT', 'At birth', 'bcg', '2019-06-01', '2019-06-10', '2019-06-02', false, false, 1), " &
            "(@p0, 'NAT', '6 weeks', 'polio one', '2019-07-13', '2019-07-20', NULL, false, false, 2), " &
            "(@p0, 'NAT', '6 weeks', 'rota extra', '2019-07-13', '2019-07-20', NULL, true, false, 3)", ptNo)
        Dim page As String = "/EMR/PrintPreview.aspx?Page=IMMUNIZATIONDET&Type=NAT&PrintSelected=false&VisitDate=05/06/2024&PT_NO=" & ptNo
        ' OptionalVaccine=false hides "rota extra"; the last assertion repeats the request with
        ' true and expects it back.
        Dim text As String = PlainText(GetPage(page & "&OptionalVaccine=false"))
        Assert.Contains("Dan Immune", text)
        Assert.Contains("At birth BCG 01/06/2019 10/06/2019 02/06/2019", text)
        Assert.Contains("POLIO ONE 13/07/2019 20/07/2019", text)
        Assert.DoesNotContain("ROTA EXTRA", text)
        Assert.Contains("ROTA EXTRA", GetPage(page & "&OptionalVaccine=true"))
    End Sub

    <Fact>
    Public Sub NurseAssessmentSummaryPrintsEachSectionWithItsAnswersForTheDoctorOnly()
        Dim ptNo As String = NewPatient("EVE ASSESSED")
        ' ON CONFLICT lets several tests share the same TESTDOC row.
        Sql("INSERT INTO doctor (do_code, docname) VALUES ('TESTDOC', 'Test Doctor') ON CONFLICT DO NOTHING")
        Dim visitNo As String = NewKey("V"), otherDoctor As String = NewKey("D")
        Sql("INSERT INTO doctor (do_code, docname) VALUES (@p0, 'Other Doctor')", otherDoctor)
        ' Three answers in two sections belong to TESTDOC, and one answer belongs to the other
        ' doctor. The last-but-one column restarts at 1 for the other doctor.
        Sql("INSERT INTO nurseassessment VALUES (@p0, @p1, 'Pain', 'Pain score', '4 of 10', 1, 'TESTDOC'), (@p0, @p1, 'Pain', 'Site', 'Left knee', 2, 'TESTDOC'), " &
            "(@p0, @p1, 'Falls', 'Fall risk', 'Low', 3, 'TESTDOC'), (@p0, @p1, 'Skin', 'Pressure sore', 'Sacrum', 1, @p2)", ptNo, visitNo, otherDoctor)
        Dim page As String = "/EMR/PrintPreview.aspx?Page=NURSEASSESSMENTSUMMARY&VisitDate=05/06/2024&PT_NO=" & ptNo & "&VisitNo=" & visitNo
        Dim text As String = PlainText(GetPage(page & "&AssDoCode=TESTDOC"))
        Assert.Contains("Eve Assessed", text)
        Assert.Contains("Doctor Test Doctor", text)
        Assert.Contains("Pain Pain score 4 of 10 Site Left knee Falls Fall risk Low", text)
        Assert.DoesNotContain("Sacrum", text)
        ' With AssDoCode empty, the docode parameter chooses the doctor instead, so only the other
        ' doctor's section prints.
        text = PlainText(GetPage(page & "&AssDoCode=&docode=" & otherDoctor))
        Assert.Contains("Skin Pressure sore Sacrum", text)
        Assert.DoesNotContain("Left knee", text)
    End Sub

    <Fact>
    Public Sub DynamicPagePrintFillsTheLayoutWithTheSavedEntry()
        Dim ptNo As String = NewPatient("FAY DYNAMIC")
        Dim pageType As String = NewKey("PG")
        Dim entry As String = NewKey("IC")
        Dim first As Integer = NewNumber()
        ' Three controls with ids first to first+2: a NEWDIV section whose id is the parent of two
        ' TEXT fields. For example, first = 500 gives section 500 holding fields 501 and 502.
        Sql("INSERT INTO dynpagecontrol VALUES (@p0, @p1, NULL, 'NEWDIV', 'Social history'), (@p0 + 1, @p1, @p0, 'TEXT', 'Smoker'), (@p0 + 2, @p1, @p0, 'TEXT', 'Alcohol')", first, pageType)
        ' Answers are keyed by the entry and the field id, with no consultation column given.
        Sql("INSERT INTO dynpagedata VALUES (@p0, @p1 + 1, 'Ten a day'), (@p0, @p1 + 2, 'Never')", entry, first)
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=EMR_DYNAMICPAGEPRINT&PageFor=OP&PAGENAME=History&PageAction=Consultation&UserName=nurse&EntDate=01/01/2024&PT_NO=" &
                                               ptNo & "&PAGETYPE=" & pageType & "&ICNSLNO=" & entry))
        Assert.Contains("Fay Dynamic", text)
        Assert.Contains("Social history Smoker Ten a day Alcohol Never", text)
        ' EntDate and UserName from the query string appear together in the footer line.
        Assert.Contains("01/01/2024 &nbsp By nurse", text)
        Dim consultation As String = NewKey("OPN"), prior As String = NewKey("OPN")
        ' Two more answers for the Smoker field, one tied to the current consultation and one to a
        ' prior consultation. They are read through OPNKEY and PriorOpnKey respectively.
        Sql("INSERT INTO dynpagedata VALUES (@p0, @p1 + 1, 'Five a day', @p2), (@p3, @p1 + 1, 'Twenty a day', @p4)", NewKey("IC"), first, consultation, NewKey("IC"), prior)
        Dim byConsultation As String = "/EMR/PrintPreview.aspx?Page=EMR_DYNAMICPAGEPRINT&PAGENAME=History&PT_NO=" & ptNo & "&PAGETYPE=" & pageType & "&OPNKEY=" & consultation
        Dim html As String = GetPage(byConsultation)
        Assert.Contains("Smoker Five a day", PlainText(html))
        ' When the page is reached by consultation, the patient ID row is expected in the markup
        ' but hidden.
        Assert.Contains("<tr style=""display:none""><td>Patient ID", html)
        ' With PriorOpnKey, the prior consultation's answer replaces the current consultation's
        ' answer.
        text = PlainText(GetPage(byConsultation & "&PriorOpnKey=" & prior))
        Assert.Contains("Smoker Twenty a day", text)
        Assert.DoesNotContain("Five a day", text)
        Dim ipNo As String = NewKey("IP")
        ' Admission data for the PageFor=IP header: the IP number, the admission day, and the ward
        ' and bed joined by a slash.
        Sql("INSERT INTO ipadmission (ip_no, pt_no, ipd_date, nsc_desc, bdc_no) VALUES (@p0, @p1, '2024-02-03 10:00', 'Ward Nine', 'B-7')", ipNo, ptNo)
        text = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=EMR_DYNAMICPAGEPRINT&PageFor=IP&PAGENAME=History&PT_NO=" & ptNo & "&IPNO=" & ipNo & "&PAGETYPE=" & pageType & "&ICNSLNO=" & entry))
        Assert.Contains("IP No " & ipNo & " Admitted 03/02/2024 Ward / Bed Ward Nine / B-7", text)
    End Sub

    <Fact>
    Public Sub DischargeSummaryFilePrintsOnlyTheChosenFiles()
        Dim ptNo As String = NewPatient("GUS FILED")
        Dim dsNo As String = NewKey("DS")
        Dim id As Integer = NewNumber()
        Sql("INSERT INTO doctor (do_code, docname) VALUES ('TESTDOC', 'Test Doctor') ON CONFLICT DO NOTHING")
        ' Three files filed under the discharge-summary key with no physical file, given ids id to
        ' id+2. The third file is left out of imgCode.
        Sql("INSERT INTO patientfile VALUES (@p0, @p1, NULL, @p2, 'xray.png', 'Chest X-ray', '2021-03-04'), (@p0 + 1, @p1, NULL, @p2, 'ecg.png', 'Resting ECG', NULL), " &
            "(@p0 + 2, @p1, NULL, @p2, 'old.png', 'Old scan', NULL)", id, ptNo, dsNo)
        ' Visual Basic evaluates id + 1 before &, so id = 500 gives imgCode=500-501, which selects
        ' the first two files.
        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=DSPATIENTFILE&DoCode=TESTDOC&PT_NO=" & ptNo & "&dsslno=" & dsNo & "&imgCode=" & id & "-" & id + 1)
        ' With no physical-file folder the path has an empty segment, hence the double slash.
        Assert.Contains("/PatientFiles/" & ptNo & "//xray.png", html)
        Assert.Contains("Chest X-ray Document Date:04/03/2021", PlainText(html))
        Assert.Contains("Resting ECG", html)
        Assert.DoesNotContain("Old scan", html)
    End Sub

    <Fact>
    Public Sub PatientFilePrintsTheChosenFilesWithTheConsultationsComplaintsDiagnosisAndPlan()
        Dim ptNo As String = NewPatient("HAL FILED")
        Dim phyNo As String = NewKey("PF")
        Dim visitNo As String = NewKey("V")
        Dim key As Long = NewNumber()
        Dim webPath As String = WebImagePath()
        ' The expected image source, built below, is the web image path followed by PatientFiles,
        ' the patient key and the physical file's name. The test writes the files into that folder
        ' under the web directory three levels above the test binaries, so that Send can fetch one
        ' of them.
        Dim folder As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../web", webPath.TrimStart("/"c), "PatientFiles", ptNo, "Box 7"))
        IO.Directory.CreateDirectory(folder)
        Try
            IO.File.WriteAllText(IO.Path.Combine(folder, "referral.txt"), "referral letter")
            IO.File.WriteAllText(IO.Path.Combine(folder, "consent.txt"), "signed consent")
            Sql("INSERT INTO doctor (do_code, docname) VALUES ('TESTDOC', 'Test Doctor') ON CONFLICT DO NOTHING")
            Sql("INSERT INTO phyfile VALUES (@p0, 'Box 7')", phyNo)
            ' key is a Long, and CInt narrows it for the integer file ids key and key+1, which
            ' imgCode names below.
            Sql("INSERT INTO patientfile VALUES (@p0, @p1, @p2, NULL, 'referral.txt', 'Referral letter', '2024-01-05'), (@p0 + 1, @p1, @p2, NULL, 'consent.txt', 'Signed consent', NULL)", CInt(key), ptNo, phyNo)
            Sql("INSERT INTO opconsult (opnkey, visitslno, patientno, doctorcode) VALUES (@p0, @p1, @p2, 'TESTDOC')", key, visitNo, ptNo)
            ' Two compexam rows for the consultation: Cough with 3 in the column expected as "(3
            ' Days)", and section 8, Treatment Plan.
            Sql("INSERT INTO compexam VALUES (@p1, @p0, 1, 'Cough', 'dry', 3, 0), (@p2, @p0, 8, 'Treatment Plan', 'Rest and fluids', 0, 0)", CInt(key), NewKey("CE"), NewKey("CE"))
            ' A diagnosis tied to the consultation, expected under the heading Principal
            ' Diagnosis.
            Sql("INSERT INTO diagnosis VALUES (@p0, @p1, @p2, 1, 1, 'J20', 'Acute bronchitis')", NewKey("DG"), ptNo, CInt(key))
            Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=PATIENTFILE&DoCode=TESTDOC&PT_NO=" & ptNo & "&VisitNo=" & visitNo & "&physlno=" & phyNo & "&imgCode=" & key & "-" & key + 1)
            Dim text As String = PlainText(html)
            Assert.Contains("Referral letter Document Date:05/01/2024", text)
            Assert.Contains("Signed consent", text)
            Assert.Contains("Cough (3 Days) dry", text)
            Assert.Contains("Principal Diagnosis J20 - Acute bronchitis", text)
            Assert.Contains("Treatment Plan Rest and fluids", text)
            Dim src As String = webPath & "/PatientFiles/" & ptNo & "/Box 7/consent.txt"
            ' The image source keeps the space in "Box 7" unencoded, and the Send below expects
            ' the web server to return the file with 200 OK.
            Assert.Contains("src='" & src & "'", html)
            Using response As HttpWebResponse = Send(src)
                Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            End Using
        Finally
            ' Deleting the patient folder, which is the parent of Box 7, inside Finally removes
            ' both written files even when an assertion fails.
            IO.Directory.Delete(IO.Path.GetDirectoryName(folder), True)
        End Try
    End Sub
End Class
