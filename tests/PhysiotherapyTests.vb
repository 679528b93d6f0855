''' <summary>
''' Checks the physiotherapy printouts of PrintPreview.aspx: the note preview, the previous-results
''' list, the request and the result print. Each test seeds its own rows through NewPhysiotherapy,
''' sometimes adds result lines, and fetches the page as the signed-in user. It then checks the
''' PlainText form of the page, where tags and white space are flattened to single spaces, so
''' expected phrases must match that flattened order exactly. CellsOfTheRowOf reads the raw HTML
''' where the number of columns matters. Rows added after seeding depend on the note numbers (phycnt
''' 1 and 2) and serials that NewPhysiotherapy uses.
''' </summary>
Public Class PhysiotherapyTests
    ''' <summary>
    ''' One shared generator supplies the session codes for NewPhysiotherapy.
    ''' </summary>
    Private Shared ReadOnly Rand As New Random()

    ''' <summary>A patient and a physiotherapy request (by a doctor, or none) with two diagnoses, note 1 of 05/03/2024 (two lines
    ''' in a morning session), note 2 of 07/03/2024 and two scheduled procedures, the second stopped. Returns {PT_NO, PhysioCode}.</summary>
    Private Shared Function NewPhysiotherapy(Optional ByVal withDoctor As Boolean = True) As String()
        ' NewKey gives prefixed keys that other runs have not used, so each test reads only its
        ' own patient, request and doctor.
        Dim ptNo As String = NewKey("PT"), physio As String = NewKey("PHY"), doctor As String = NewKey("D")
        ' Next excludes its upper bound, so the code falls between 1 and Integer.MaxValue - 1. It
        ' is never 0, which is the session value that note 2's lines use.
        Dim session As Integer = Rand.Next(1, Integer.MaxValue)
        Sql("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptd_dob) VALUES (@p0, 'JOHN PHYSIO', 'M', '1980-02-03')", ptNo)
        Sql("INSERT INTO doctor (do_code, docname, docqualification, docspeciality, departmentname) VALUES (@p0, 'Meera Nair', 'MD', 'Neurology', 'neurology')", doctor)
        ' Positional insert. The fifth value is the requesting doctor code, or DBNull when
        ' withDoctor is False. The dates 2024-03-01 (requested) and 2024-03-02 (start) and the
        ' duration of 10 are expected back as 01/03/2024, 02/03/2024 and "10 Day(s)".
        Sql("INSERT INTO physiotherapy VALUES (@p0, @p1, 'OP', 'V1', @p2, '2024-03-01', 'Outside Ref', 'Anu Therapist', '2024-03-02', 10, 'Hot packs and stretching')",
            physio, ptNo, If(withDoctor, CObj(doctor), DBNull.Value))
        ' Both diagnoses carry a qualifier, and each printout is expected to join the names and
        ' qualifiers in its own way.
        Sql("INSERT INTO physiodiagnosis VALUES (@p0, 1, 'Lumbar spondylosis', 'chronic'), (@p0, 2, 'Frozen shoulder', 'left')", physio)
        Sql("INSERT INTO physiosession VALUES (@p0, 'Morning session')", session)
        ' Columns in order: physio code, note number, serial, date, session, procedure, machines,
        ' note, advice, therapists. Note 1 has two lines in the seeded session. Note 2 has one
        ' line with session 0 and NULL machines and advice. The comma lists are expected to print
        ' as separate words.
        Sql("INSERT INTO physioresult VALUES (@p0, 1, 1, '2024-03-05', @p1, 'IFT', 'Machine A,Machine B', 'Pain reduced', 'Continue exercises', 'Anu,Binu'), " &
            "(@p0, 1, 2, '2024-03-05', @p1, 'Ultrasound', 'Sonic 1', 'Mobility better', 'Rest', 'Anu'), (@p0, 2, 1, '2024-03-07', 0, 'TENS', NULL, 'Less stiffness', NULL, 'Binu')", physio, session)
        ' The second schedule row has a stop date and a reason, and the request print is expected
        ' to show them as "[Stopped Schedule] Patient felt pain".
        Sql("INSERT INTO physioschedule VALUES (@p0, 1, '2024-03-05', @p1, 'IFT', 'ten minutes', NULL, NULL), (@p0, 2, '2024-03-07', @p1, 'Ultrasound', NULL, '2024-03-07', 'Patient felt pain')", physio, session)
        ' Callers read the patient number from index 0 and the physio code from index 1.
        Return {ptNo, physio}
    End Function

    ''' <summary>The number of cells of the table row that holds the text.</summary>
    Private Shared Function CellsOfTheRowOf(ByVal text As String, ByVal html As String) As Integer
        ' The pattern runs from a <tr> to the first occurrence of text and on to the next </tr>.
        ' The (?!<tr>) guard keeps any other <tr> from opening in between, so the match is the row
        ' that actually holds the text. The text is placed in the pattern unescaped, so it must
        ' not contain regex metacharacters. With no match the row is empty and the count is 0.
        Dim row As String = System.Text.RegularExpressions.Regex.Match(html, "<tr>(?:(?!<tr>)[\s\S])*?" & text & "[\s\S]*?</tr>").Value
        ' This counts opening td tags with or without attributes, so empty cells still count.
        Return System.Text.RegularExpressions.Regex.Matches(row, "<td").Count
    End Function

    <Fact>
    Public Sub PreviewPrintsTheLinesOfTheNoteOfThatDateAndCount()
        Dim p As String() = NewPhysiotherapy()
        ' Resultdate uses dd/MM/yyyy, and phycnt=1 together with that date selects note 1 only.
        ' SessionDesc supplies the caption text "Morning".
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=PHYSIOTHERAPYPREVIEW&PT_NO=" & p(0) & "&PhysioCode=" & p(1) & "&Resultdate=05/03/2024&phycnt=1&SessionDesc=Morning"))
        Assert.Contains("John Physio", text)
        Assert.Contains("Reference Doctor : Dr.Meera Nair,MD", text)
        Assert.Contains("Note Date :05/03/2024 Session : Morning", text)
        ' The two lines of note 1 appear in serial order, numbered 1 and 2.
        Assert.Contains("1 IFT Machine A Machine B Pain reduced Continue exercises Anu Binu 2 Ultrasound Sonic 1 Mobility better Rest Anu", text)
        Assert.DoesNotContain("TENS", text)
        ' The diagnoses are expected to be joined by a literal "&nbsp" with no semicolon, which
        ' PlainText leaves as it is.
        Assert.Contains(": Lumbar spondylosis chronic &nbsp &nbspFrozen shoulder left", text)
        Assert.Contains(":Hot packs and stretching", text)
        ' No bracketed word may remain, so every template placeholder must have been filled.
        Assert.DoesNotMatch("\[\w+\]", text)
    End Sub

    <Fact>
    Public Sub PreviewOfARequestWithNoDoctorAndNoSessionLeavesTheirCaptionsOutAndALineWithEmptyColumnsItsCells()
        Dim p As String() = NewPhysiotherapy(withDoctor:=False)
        ' This extra line on note 2 leaves procedure, machine, advice and therapist NULL, to check
        ' that the row still renders all of its cells.
        Sql("INSERT INTO physioresult VALUES (@p0, 2, 2, '2024-03-07', 0, NULL, NULL, 'Walked well', NULL, NULL)", p(1))
        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=PHYSIOTHERAPYPREVIEW&PT_NO=" & p(0) & "&PhysioCode=" & p(1) & "&Resultdate=07/03/2024&phycnt=2")
        Dim text As String = PlainText(html)
        Assert.Contains("1 TENS Less stiffness Binu", text)
        ' Six cells match the six headers Sl.No, Procedure, Machine, Note, Advice and
        ' Physiotherapist.
        Assert.Equal(6, CellsOfTheRowOf("Walked well", html))
        ' With a NULL doctor and a session of 0, the captions themselves disappear, not just their
        ' values.
        Assert.DoesNotContain("Reference Doctor", text)
        Assert.DoesNotContain("Session", text)
        Assert.DoesNotMatch("\[\w+\]", text)
    End Sub

    <Fact>
    Public Sub PreviousResultsListEveryNoteInTheRangeNumberedAcrossDates()
        Dim p As String() = NewPhysiotherapy()
        ' The first row is a note dated in April, outside the requested range. The second row is
        ' another line on note 2, inside the range.
        Sql("INSERT INTO physioresult VALUES (@p0, 3, 1, '2024-04-10', 0, 'Traction', NULL, 'Out of range', NULL, NULL), (@p0, 2, 2, '2024-03-07', 0, NULL, NULL, 'Walked well', NULL, NULL)", p(1))
        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=PHYSIOTHERAPYPREVRESULTS&PT_NO=" & p(0) & "&PhysioCode=" & p(1) & "&FromDate=01/03/2024&ToDate=31/03/2024")
        Dim text As String = PlainText(html)
        ' This check uses the raw HTML, because the heading markup for each date is part of what
        ' is expected.
        Assert.Contains("<div><br/><b>Physiotherapy Note Date : 05/03/2024</b>", html)
        Assert.Equal(6, CellsOfTheRowOf("Walked well", html))
        ' The doubled colon is part of the expected output.
        Assert.Contains("Requested Doctor: : Dr. Meera Nair,MD", text)
        Assert.Contains("Requested Date: : 01/03/2024", text)
        Assert.Contains("Start Date : 02/03/2024", text)
        Assert.Contains("Duration : 10 Day(s)", text)
        Assert.Contains("Physiotherapy Note Date : 05/03/2024 Session :Morning session", text)
        Assert.Contains("1 IFT Machine A Machine B Pain reduced Continue exercises Anu Binu 2 Ultrasound", text)
        ' The numbering continues across dates: note 1 used serials 1 and 2, so TENS on 07/03 is
        ' numbered 3. The header row is repeated for each date.
        Assert.Contains("Physiotherapy Note Date : 07/03/2024 Sl.No Procedure Machine Note Advice Physiotherapist 3 TENS Less stiffness Binu", text)
        ' Here all the diagnosis names come first and the qualifiers follow.
        Assert.Contains(": Lumbar spondylosis Frozen shoulder chronic left", text)
        ' ToDate 31/03/2024 leaves out the April note.
        Assert.DoesNotContain("Out of range", text)
    End Sub

    <Fact>
    Public Sub PreviousResultsWithNoNoteInTheRangeStillPrintTheRequestWithoutPlaceholders()
        Dim p As String() = NewPhysiotherapy()
        ' The range lies in 2023, so no note falls inside it.
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=PHYSIOTHERAPYPREVRESULTS&PT_NO=" & p(0) & "&PhysioCode=" & p(1) & "&FromDate=01/01/2023&ToDate=31/01/2023"))
        Assert.Contains("John Physio", text)
        Assert.Contains(":Hot packs and stretching", text)
        Assert.DoesNotContain("Physiotherapy Note Date", text)
        Assert.DoesNotMatch("\[\w+\]", text)
    End Sub

    <Fact>
    Public Sub RequestPrintsTheDetailsAndTheScheduleForOutAndInPatients()
        Dim p As String() = NewPhysiotherapy()
        ' The birth date is set relative to today, one day beyond 44 years 7 months, so the age
        ' still reads 44 years 7 months on whatever day the test runs.
        Sql("UPDATE patient SET ptd_dob = @p1 WHERE pt_no = @p0", p(0), Date.Today.AddYears(-44).AddMonths(-7).AddDays(-1))
        ' The same request is printed twice, once with OP and once with IP appended.
        Dim url As String = "/EMR/PrintPreview.aspx?Page=PHYSIOTHERAPYREQPREVIEW&PT_NO=" & p(0) & "&PhysioCode=" & p(1) & "&VisitNo=V1&OPIP="
        Dim op As String = PlainText(GetPage(url & "OP"))
        Assert.Contains("44Years 7Months", op)
        Assert.Contains("Requested by Meera Nair Physiotherapist Anu Therapist Start date 02/03/2024 Duration 10 days", op)
        Assert.Contains("Ref Doctor :&nbsp; Outside Ref", op)
        ' The diagnosis name and its qualifier are separated by six non-breaking-space entities.
        Assert.Contains("Lumbar spondylosis &nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;chronic", op)
        Assert.Contains("Treatment Hot packs and stretching", op)
        Assert.Contains("05/03/2024 IFT ten minutes", op)
        Assert.Contains("07/03/2024 Ultrasound [Stopped Schedule] Patient felt pain", op)
        Dim ip As String = PlainText(GetPage(url & "IP"))
        ' Only the IP layout has the Requested Session column, which is filled from the session
        ' description.
        Assert.Contains("Requested Session", ip)
        Assert.Contains("05/03/2024 Morning session IFT ten minutes", ip)
    End Sub

    <Fact>
    Public Sub ResultPrintListsTheNotesByDateUnderTheDiagnosisAndTreatment()
        Dim p As String() = NewPhysiotherapy()
        ' This second doctor is passed as ReqDoCode and is expected to appear as "Requested by" in
        ' place of the request's own doctor. Its department is left NULL.
        Dim reqDoctor As String = NewKey("D")
        Sql("INSERT INTO doctor (do_code, docname, docqualification, docspeciality) VALUES (@p0, 'Ravi Kumar', 'MBBS', 'Orthopaedics')", reqDoctor)
        ' Note 3 names only the key columns, procedure and result, so its session, machine, advice
        ' and therapist are NULL.
        Sql("INSERT INTO physioresult (physiocode, phycnt, slno, phy_resultdate, sessioncode, pdc_desc, sresult) VALUES (@p0, 3, 1, '2024-03-09', NULL, 'Walking', 'Steady gait')", p(1))
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=PHYSIORESULTPRINT&PT_NO=" & p(0) & "&PhysioCode=" & p(1) & "&ReqDoCode=" & reqDoctor))
        Assert.Contains("Requested by Ravi Kumar MBBS Speciality Orthopaedics", text)
        ' Each diagnosis prints as name(qualifier) followed by a comma, including after the last
        ' one.
        Assert.Contains("Diagnosis Lumbar spondylosis(chronic),Frozen shoulder(left),", text)
        Assert.Contains("Treatment Hot packs and stretching", text)
        ' The notes run in date order. The session caption appears only where a session code is
        ' set, and machines and therapists are not printed in this layout.
        Assert.Contains("05/03/2024 Session: Morning session IFT Pain reduced Continue exercises Ultrasound Mobility better Rest 07/03/2024 TENS Less stiffness 09/03/2024 Walking Steady gait", text)
    End Sub

    <Fact>
    Public Sub ClosedResultPrintNamesEachSessionOnceAndSaysWhenNoNoteHasData()
        Dim p As String() = NewPhysiotherapy()
        Sql("INSERT INTO physioresult (physiocode, phycnt, slno, phy_resultdate, sessioncode, pdc_desc, sresult) VALUES (@p0, 3, 1, '2024-03-09', NULL, 'Walking', 'Steady gait')", p(1))
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=PHYSIORESULTPRINT&PhyClose=Y&PT_NO=" & p(0) & "&PhysioCode=" & p(1)))
        Assert.Contains("05/03/2024 Session: Morning session IFT Pain reduced Continue exercises Ultrasound Mobility better Rest", text)
        Assert.Contains("09/03/2024 Walking Steady gait", text)
        ' Two lines share the morning session, yet its caption must appear once.
        Assert.Equal(1, System.Text.RegularExpressions.Regex.Matches(text, "Session: Morning session").Count)
        ' This physio code has no physiotherapy request and only one result row carrying keys and
        ' a date, with no procedure or note.
        Dim empty As String = NewKey("PHY")
        Sql("INSERT INTO physioresult (physiocode, phycnt, slno, phy_resultdate) VALUES (@p0, 1, 1, '2024-03-05')", empty)
        ' The message is searched in the raw page, not in its PlainText form.
        Assert.Contains("No data available.", GetPage("/EMR/PrintPreview.aspx?Page=PHYSIORESULTPRINT&PhyClose=Y&PT_NO=" & p(0) & "&PhysioCode=" & empty))
    End Sub
End Class
