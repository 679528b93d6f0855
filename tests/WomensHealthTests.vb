''' <summary>INFERTILITY, GYNECOLOGYPREVIEW, ANTENATALSUMMARY and ANTENATALCARD printouts.</summary>
Public Class WomensHealthTests
    Private Shared Function NewPatient() As String
        Dim ptNo As String = NewKey("PT")
        Sql("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptd_dob) VALUES (@p0, 'MARY WOMAN', 'F', '1990-03-02')", ptNo)
        Return ptNo
    End Function

    Private Shared Function NewDoctor() As String
        Dim doCode As String = NewKey("D")
        Sql("INSERT INTO doctor (do_code, docname, salutation, docqualification, docspeciality, departmentname) VALUES (@p0, 'Gina Gyn', 'Dr', 'MD', 'Obstetrics', 'GYNAECOLOGY')", doCode)
        Return doCode
    End Function

    ''' <summary>
    ''' Fetches the print preview page for the given query string and reduces it to plain text, so
    ''' the assertions match the printed words and not the markup around them.
    ''' </summary>
    Private Shared Function Print(ByVal query As String) As String
        Return PlainText(GetPage("/EMR/PrintPreview.aspx?" & query))
    End Function

    <Fact>
    Public Sub InfertilityPrintsTheVisitWithItsObstetricHistoryAndSemenAnalyses()
        Dim ptNo As String = NewPatient(), doCode As String = NewDoctor(), key As Long = NewNumber()
        ' Sets the birth date to 36 years, 2 months and 1 day before today, so the printed age is
        ' "36Years 2Months" whatever day the test runs; the extra day keeps it clear of the month
        ' boundary.
        Sql("UPDATE patient SET ptd_dob = @p1 WHERE pt_no = @p0", ptNo, Date.Today.AddYears(-36).AddMonths(-2).AddDays(-1))
        ' Weight 60 and height 160 give 60 / (1.6 × 1.6) = 60 / 2.56 = 23.4375, which prints as
        ' "BMI 23.44". Infertility 'P' is printed as "Infertility Primary", and in_press 'Y' is
        ' printed as "Yes" ahead of the pressure reading.
        Sql("INSERT INTO infertility (pt_no, vsc_slno, opn_key, do_code, vsd_date, infertility, in_husname, in_husocc, in_press, in_pressdata, ifc_chiefcomplaint, ifn_weight, ifn_height, ifc_advice) " &
            "VALUES (@p0, 'V1', @p1, @p2, '2024-03-01', 'P', 'John Husband', 'Farmer', 'Y', '140/90', 'No conception', 60, 160, 'Folic acid')", ptNo, key, doCode)
        ' Two obstetric history rows, which the printout numbers from obst_slno as P1 and P2 and
        ' shows in that order on one line.
        Sql("INSERT INTO infertilityobst (pt_no, vsc_slno, opn_key, do_code, obst_slno, obst_spontanious, obst_lbirth) VALUES (@p0, 'V1', @p1, @p2, 1, 'Yes', 'Girl'), (@p0, 'V1', @p1, @p2, 2, 'No', 'Boy')", ptNo, key, doCode)
        ' Two semen analyses on different days, which the regex at the end of the test expects in
        ' slno order, each with its date printed day-first.
        Sql("INSERT INTO infertilitysemen (pt_no, vsc_slno, opn_key, do_code, isn_slno, isd_date, isc_volume) VALUES (@p0, 'V1', @p1, @p2, 1, '2024-03-01', '2.5ml'), (@p0, 'V1', @p1, @p2, 2, '2024-03-02', '3.1ml')", ptNo, key, doCode)

        ' VisitDate is passed day-first (dd/MM/yyyy), the same format the printout uses for its
        ' own dates.
        Dim text As String = Print("Page=INFERTILITY&PT_NO=" & ptNo & "&VisitNo=V1&opnkey=" & key & "&DoCode=" & doCode & "&VisitDate=01/03/2024")
        Assert.Contains("Mary Woman", text)
        Assert.Contains("36Years 2Months", text)
        Assert.Contains("Gina Gyn", text)
        ' The husband's name is printed with a "Mr." prefix, followed by the occupation.
        Assert.Contains("Mr.John Husband, Farmer", text)
        Assert.Contains("Infertility Primary", text)
        Assert.Contains("P1 Yes Girl P2 No Boy", text)
        Assert.Contains("Pressure : Yes - 140/90", text)
        ' The ".*" allows other text between the two analysis rows, while still requiring row 1 to
        ' come before row 2.
        Assert.Matches("1 01/03/2024 2\.5ml .*2 02/03/2024 3\.1ml", text)
        Assert.Contains("No conception", text)
        Assert.Contains("BMI 23.44", text)
        Assert.Contains("Folic acid", text)
    End Sub

    <Fact>
    Public Sub InfertilityWithAnUnknownDoctorPrintsNothing()
        ' The infertility row has no do_code, and the DoCode sent in the query is a fresh key that
        ' matches no doctor row, so the page finds no doctor for the visit.
        Dim ptNo As String = NewPatient(), key As Long = NewNumber()
        Sql("INSERT INTO infertility (pt_no, vsc_slno, opn_key, infertility, ifc_chiefcomplaint) VALUES (@p0, 'V1', @p1, 'S', 'No conception')", ptNo, key)
        Dim text As String = Print("Page=INFERTILITY&PT_NO=" & ptNo & "&VisitNo=V1&opnkey=" & key & "&DoCode=" & NewKey("NODOC"))
        ' With no matching doctor, not even the patient header is printed, not just the visit
        ' body.
        Assert.DoesNotContain("Mary Woman", text)
        Assert.DoesNotContain("No conception", text)
    End Sub

    <Fact>
    Public Sub GynecologyPrintsTheVisitWithTheMaritalStatusName()
        Dim ptNo As String = NewPatient(), doCode As String = NewDoctor(), key As Long = NewNumber(), msCode As String = NewKey("MS")
        Sql("INSERT INTO maritalstatus VALUES (@p0, 'Married')", msCode)
        ' The complaint contains "<b>" so the test can check that it is HTML-encoded. The LMP is
        ' stored ISO-style and must print day-first as 11/02/2024, and ms_code must be resolved to
        ' its marital status name.
        Sql("INSERT INTO gynecology (pt_no, vsc_slno, opn_key, do_code, vsd_date, opc_complaint, g_value, ms_code, lmp, special_comments, dm, blood_group) " &
            "VALUES (@p0, 'V1', @p1, @p2, '2024-03-01', 'Pelvic pain <b>', '2', @p3, '2024-02-11', 'Review in 2 weeks', 'Mother', 'B+')", ptNo, key, doCode, msCode)

        ' Uses GetPage directly instead of Print, because the encoding check at the next line
        ' needs the raw HTML before it is reduced to text.
        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=GYNECOLOGYPREVIEW&PT_NO=" & ptNo & "&VisitNo=V1&opnkey=" & key & "&DoCode=" & doCode & "&VisitDate=01/03/2024")
        Assert.Contains("Pelvic pain &lt;b&gt;", html)
        Dim text As String = PlainText(html)
        Assert.Contains("Mary Woman", text)
        Assert.Contains("Visit date 01/03/2024", text)
        Assert.Contains("G : 2", text)
        Assert.Contains("Marital Status : Married", text)
        Assert.Contains("L M P : 11/02/2024", text)
        Assert.Contains("Remarks : Review in 2 weeks", text)
        Assert.Contains("Diabetes Mellitus : Mother", text)
        Assert.Contains("Blood Group : B+", text)
    End Sub

    <Fact>
    Public Sub GynecologyViewAllListsEveryVisitAndDateSearchOnlyThoseInRange()
        Dim ptNo As String = NewPatient()
        ' Two visits a month apart with no doctor, so the listing modes are tested without a
        ' DoCode.
        Sql("INSERT INTO gynecology (pt_no, vsc_slno, opn_key, vsd_date, opc_complaint) VALUES (@p0, 'V1', @p1, '2024-03-01', 'First complaint'), (@p0, 'V2', @p2, '2024-04-05', 'Second complaint')",
            ptNo, NewNumber(), NewNumber())

        ' VIEWALL must list every visit in date order; the DSEARCH call below, limited to April,
        ' must keep the April visit and drop the March one.
        Dim all As String = Print("Page=GYNECOLOGYPREVIEW&PT_NO=" & ptNo & "&EntryFrom=VIEWALL")
        Assert.Matches("01/03/2024 Complaint : First complaint .*05/04/2024 Complaint : Second complaint", all)
        Dim april As String = Print("Page=GYNECOLOGYPREVIEW&PT_NO=" & ptNo & "&EntryFrom=DSEARCH&FromD=01/04/2024&ToD=30/04/2024")
        Assert.Contains("05/04/2024 Complaint : Second complaint", april)
        Assert.DoesNotContain("First complaint", april)
    End Sub

    ''' <summary>An antenatal note of the visit key, on the date given, for the pregnancy that started at startKey.</summary>
    Private Shared Sub AddNote(ByVal ptNo As String, ByVal key As Long, ByVal visitNo As String, ByVal day As String, ByVal startKey As Long, ByVal history As String, ByVal breast As String)
        ' Every note shares the same LMP, EDD, gravida 2, para 1, review text and doctor 'D1'. The
        ' day is cast to date in SQL, and a Nothing breast value is sent as DBNull, so the column
        ' is stored as NULL rather than as text.
        Sql("INSERT INTO antenatalnotes (opn_key, pt_no, ip_no, do_code, ant_date, ann_startopnkey, lmp, edd, gravida, para, anc_husname, anc_medicalhist, anc_review, pe_head, pe_head_rem, anc_gynbreast) " &
            "VALUES (@p0, @p1, @p2, 'D1', @p3::date, @p4, '2024-01-01', '2024-10-08', 2, 1, 'John Husband', @p5, 'Scan at 20 weeks', 'Y', 'Thyroid normal', @p6)", key, ptNo, visitNo, day, startKey, history, If(breast, CObj(DBNull.Value)))
    End Sub

    ''' <summary>Two antenatal course entries and two investigation results of the pregnancy that started at startKey.</summary>
    Private Shared Sub AddCourseAndRemarks(ByVal ptNo As String, ByVal key As Long, ByVal startKey As Long, ByVal tag As String)
        ' The tag is joined onto each complaint (and each haemoglobin result below) with the SQL
        ' || operator, so a test can tell whose pregnancy a printed row came from.
        Sql("INSERT INTO antenatalcourse (pt_no, opn_key, ann_startopnkey, ac_slno, ac_date, ac_weight, ac_bp, acc_complaints) VALUES " &
            "(@p0, @p1, @p2, 1, '2024-03-01', '61', '120/80', @p3 || ' nausea'), (@p0, @p1, @p2, 2, '2024-04-05', '63', '118/76', @p3 || ' back pain')", ptNo, key, startKey, tag)
        Sql("INSERT INTO obstetricsremarks (pt_no, opn_key, ann_startopnkey, ord_slno, ord_date, orc_haemoglobin) VALUES " &
            "(@p0, @p1, @p2, 1, '2024-03-01', @p3 || ' Hb 11.2'), (@p0, @p1, @p2, 2, '2024-04-05', @p3 || ' Hb 11.9')", ptNo, key, startKey, tag)
    End Sub

    <Fact>
    Public Sub AntenatalSummaryPrintsTheVisitsDiagnosisHistoryCourseAndRemarks()
        Dim ptNo As String = NewPatient(), key As Long = NewNumber()
        ' Passing the note's own key as startKey makes this visit the start of its pregnancy.
        AddNote(ptNo, key, "V1", "2024-03-01", key, "Asthma", "Breast normal")
        AddCourseAndRemarks(ptNo, key, key, "Now")
        Sql("INSERT INTO prevpregnancy (pt_no, opn_key, pp_slno, pp_year, pp_gender, pp_deltype) VALUES (@p0, @p1, 1, '2019', 'F', 'Normal'), (@p0, @p1, 2, '2021', 'M', 'Caesarean')", ptNo, key)
        ' The diagnosis comes from opconsult, matched by key and visit 'V1'. Its "&" is expected
        ' to appear as "&amp;" even in the extracted text.
        Sql("INSERT INTO opconsult (opnkey, visitslno, patientno, doctorcode, otherdiagnosis) VALUES (@p0, 'V1', @p1, 'D1', 'Gestational diabetes & anaemia')", key, ptNo)
        ' Adds an ampersand to the head/neck remark, which is asserted in the same encoded form as
        ' the diagnosis.
        Sql("UPDATE antenatalnotes SET pe_head_rem = 'Thyroid normal & soft' WHERE opn_key = @p0", key)

        Dim text As String = Print("Page=ANTENATALSUMMARY&PT_NO=" & ptNo & "&CallFrom=VISITWISE&OPN_KEY=" & key)
        Assert.Contains("Mary Woman", text)
        Assert.Contains("01/03/2024 Diagnosis Gestational diabetes &amp; anaemia", text)
        ' The stored gender codes F and M are printed as Female and Male.
        Assert.Contains("1 2019 Female Normal", text)
        Assert.Contains("2 2021 Male Caesarean", text)
        ' The "\S+" stands in for the course dates, whose printed form this assertion leaves open.
        Assert.Matches("1 \S+ 61 120/80 Now nausea .*2 \S+ 63 118/76 Now back pain", text)
        Assert.Contains("LMP : 01/01/2024 EDD by date : 08/10/2024", text)
        Assert.Contains("Gravida : 2 Para : 1", text)
        Assert.Contains("Medical History : Asthma", text)
        Assert.Contains("Head/Neck/Thyroid :Thyroid normal &amp; soft", text)
        Assert.Matches("Now Hb 11\.2 .*Now Hb 11\.9", text)
        Assert.Contains("Investigation Remarks : Scan at 20 weeks", text)
        ' The breast finding appears under a GYNAECOLOGY heading only because this note has one.
        Assert.Contains("GYNAECOLOGY Breast Breast normal", text)
    End Sub

    <Fact>
    Public Sub AntenatalSummaryShowAllListsEveryVisitOnceAndAllInfertilityVisits()
        Dim ptNo As String = NewPatient(), first As Long = NewNumber(), second As Long = NewNumber()
        AddNote(ptNo, first, "V1", "2024-03-01", first, "Asthma early", "Breast normal")
        ' The second note's startKey is the first note's key, putting both visits in one
        ' pregnancy; its breast value is NULL.
        AddNote(ptNo, second, "V2", "2024-04-05", first, "Asthma later", Nothing)
        Sql("INSERT INTO infertility (pt_no, vsc_slno, opn_key, vsd_date, ifc_chiefcomplaint) VALUES (@p0, 'V1', @p1, '2024-03-01', 'Complaint one'), (@p0, 'V2', @p2, '2024-04-05', 'Complaint two')", ptNo, first, second)

        Dim text As String = Print("Page=ANTENATALSUMMARY&PT_NO=" & ptNo & "&CallFrom=SHOWALL")
        Assert.Matches("01/03/2024 .*Medical History : Asthma early .*05/04/2024 .*Medical History : Asthma later", text)
        ' Exactly two occurrences of GYNAECOLOGY for two notes shows that neither visit is printed
        ' twice in SHOWALL mode.
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(text, "GYNAECOLOGY").Count)
        ' SHOWALL also lists every infertility visit of the patient, by date, with its chief
        ' complaint.
        Assert.Matches("INFERTILITY 01/03/2024 Chief Complaints Complaint one .*05/04/2024 Chief Complaints Complaint two", text)
    End Sub

    <Fact>
    Public Sub AntenatalCardPrintsTheNoteBloodGroupInvestigationsAndCourse()
        Dim ptNo As String = NewPatient(), key As Long = NewNumber(), bgCode As String = NewKey("BG")
        ' The blood group code fills the first two columns, and 'O Positive' is the name the card
        ' must print.
        Sql("INSERT INTO bloodgroup VALUES (@p0, @p0, 'O Positive')", bgCode)
        AddNote(ptNo, key, "V1", "2024-03-01", key, "Asthma", Nothing)
        ' Links the note to the blood group and sets maturity, which is printed as "ML : Mature".
        Sql("UPDATE antenatalnotes SET bg_code = @p1, anc_maturity = 'Mature' WHERE opn_key = @p0", key, bgCode)
        AddCourseAndRemarks(ptNo, key, key, "Now")

        Dim text As String = Print("Page=ANTENATALCARD&PT_NO=" & ptNo & "&CallFrom=VISITWISE&OPN_KEY=" & key)
        Assert.Contains("Mary Woman", text)
        Assert.Contains("Husband John Husband", text)
        Assert.Contains("ML : Mature", text)
        Assert.Contains("Gravida : 2 Para : 1", text)
        Assert.Contains("LMP : 01/01/2024 EDD : 08/10/2024", text)
        Assert.Contains("BLOOD GROUP : O Positive", text)
        Assert.Contains("MEDICAL : Asthma", text)
        Assert.Contains("REMARKS : Scan at 20 weeks", text)
        ' Investigation rows print their serial number, then two fields this assertion leaves
        ' open, then the tagged haemoglobin result.
        Assert.Matches("1 \S+ \S+ Now Hb 11\.2 .*2 \S+ \S+ Now Hb 11\.9", text)
        Assert.Matches("1 \S+ 61 120/80 .*Now nausea 2 \S+ 63 118/76 .*Now back pain", text)
    End Sub

    <Fact>
    Public Sub AntenatalCardKeepsToThePregnancyOfTheNote()
        ' The older key starts a second pregnancy for the same patient, with its own course and
        ' remark rows tagged "Before".
        Dim ptNo As String = NewPatient(), older As Long = NewNumber(), key As Long = NewNumber()
        AddNote(ptNo, key, "V1", "2024-03-01", key, "Asthma", Nothing)
        AddCourseAndRemarks(ptNo, key, key, "Now")
        AddCourseAndRemarks(ptNo, older, older, "Before")

        Dim text As String = Print("Page=ANTENATALCARD&PT_NO=" & ptNo & "&CallFrom=VISITWISE&OPN_KEY=" & key)
        Assert.Contains("Now nausea", text)
        Assert.Contains("Now Hb 11.2", text)
        ' No "Before" row may appear, so the card must select course and remark rows by the note's
        ' pregnancy and not by patient alone.
        Assert.DoesNotContain("Before", text)
        ' With no bg_code on the note, the card is expected to show "ICT" on the blood group line.
        Assert.Contains("BLOOD GROUP : ICT", text)
    End Sub
End Class
