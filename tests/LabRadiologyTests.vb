''' <summary>
''' Seeds lab and radiology records for a new patient and doctor with direct SQL, then requests the
''' EMR print preview for them and checks the returned HTML or its flattened text. NewPatient
''' returns the patient key and passes the doctor key back through its ByRef argument. LabTest and
''' TwoScans add result rows, and each Fact method then adds detail tables before it requests the
''' page. Each test seeds its own patient under new keys, so tests do not share rows. The Visit
''' fragment names visit V1, the sample day and a date window around it, and most requests append
''' it.
''' </summary>
Public Class LabRadiologyTests
    ''' <summary>
    ''' Query-string tail used by most requests: visit V1 on the sample day, an Fdate to Tdate
    ''' window that spans the days around it, and ViewType G. Tests that need another visit or
    ''' another window write their own query.
    ''' </summary>
    Private Const Visit As String = "&VisitDate=05/03/2024&VisitNo=V1&Fdate=01/03/2024&Tdate=06/03/2024&ViewType=G"

    ''' <summary>A new patient (DORA LABTEST) and doctor (Ravi Path); the doctor's code goes to doCode.</summary>
    Private Shared Function NewPatient(ByRef doCode As String) As String
        Dim ptNo As String = NewKey("PT")
        doCode = NewKey("DR")
        ' The name is stored in upper case and the pages print it title-cased, which is why the
        ' assertions look for Dora Labtest.
        Sql("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptd_dob, ptd_date, ptc_mobile) VALUES (@p0, 'DORA LABTEST', 'F', '1985-02-03', '2020-01-01', '999-1')", ptNo)
        Sql("INSERT INTO doctor (do_code, docname, docqualification, docspeciality, docregno) VALUES (@p0, 'Ravi Path', 'MD', 'Pathology', 'REG-77')", doCode)
        Return ptNo
    End Function

    ''' <summary>A test of the sample collected on 5 March 2024: line cnt, code (its own sub-code), report type kind.</summary>
    Private Shared Sub LabTest(ByVal ptNo As String, ByVal slNo As String, ByVal cnt As Integer, ByVal code As String, ByVal kind As String)
        Sql("INSERT INTO labresult (pt_no, bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pdc_desc, pdc_print, pdc_reptype, pg_code, pgc_desc, pgn_order, testgroupdesc, bmd_coll, bmd_date, resultverifieddate) " &
            "VALUES (@p0, @p1, @p2, @p3, @p3, @p3 || ' test', @p3 || ' test', @p4, 'G' || @p2, @p3 || ' group', @p2, @p3 || ' set', '2024-03-05 10:00', '2024-03-05', 'verified ' || @p3)", ptNo, slNo, cnt, code, kind)
    End Sub


    ''' <summary>
    ''' Builds one sample with eleven lines, each with a different report-type letter, and fills the
    ''' detail table that each type reads. It then checks that a single LAB page prints every one of
    ''' them.
    ''' </summary>
    <Fact>
    Public Sub LabPrintsEveryKindOfResult()
        Dim doCode As String = Nothing, ptNo As String = NewPatient(doCode), s As String = NewKey("S")
        For Each t As String() In {({"1", "IMM", "I"}), ({"2", "HIS", "H"}), ({"3", "MIC", "M"}), ({"4", "GTT", "G"}), ({"5", "DC", "D"}), ({"6", "FREE", "F"}),
                                   ({"7", "FMT", "R"}), ({"8", "STO", "S"}), ({"9", "SEM", "E"}), ({"10", "URI", "U"}), ({"11", "CYT", "T"})}
            LabTest(ptNo, s, CInt(t(0)), t(1), t(2))
        Next
        Sql("UPDATE labresult SET tsc_result = 'Positive', doctorviewremarks = 'Seen & noted' WHERE bmc_slno = @p0 AND bmc_cnt = 1", s)
        Sql("INSERT INTO labnormalvalue VALUES (@p0, 1, 'IMM', 1, 'I', 'Negative', 'NR', 0, 0), (@p0, 1, 'IMM', 2, 'I', 'Borderline', NULL, 1, 5)", s)
        Sql("INSERT INTO labhistopathology (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_main_pdcodesub, hpd_collect, lab_no, hpc_specimen, hpc_sitetaken, hpc_clinical, hpc_history, " &
            "hpc_macroscopic, hpc_microscopic, hpc_diagnosis, hdc_commentdetl, hpc_addendum, tsc_addendumentered) VALUES (@p0, 2, 'HIS', 'HIS', 'HIS', '2024-03-05', 'LAB-42', " &
            "'Skin piece', 'Left arm', 'Lump', 'Lipoma?', '2 cm grey', 'Fat cells', 'Benign lipoma', 'No malignancy', 'Rechecked', 'Y'), " &
            "(@p0, 2, 'HIS', 'HIS2', 'HIS', '2024-03-05', 'LAB-43', 'Second piece', 'Right arm', NULL, NULL, NULL, NULL, 'Second lipoma', NULL, NULL, 'N')", s)
        Sql("INSERT INTO labinterpretation VALUES (@p0, 2, 'HIS', 'Histo footer note'), (@p0, 7, 'FMT', 'Formatted footer note')", s)
        Sql("INSERT INTO labaddendum VALUES (@p0, 2, 'HIS', 'HIS', 1, 'Histo addendum'), (@p0, 7, 'FMT', 'FMT', 1, 'Formatted addendum')", s)
        ' Both microbiology rows share the organism and the growth and differ only in the
        ' antibiotic. The organism is therefore expected once, as "1.E. coli 1.10^5", followed by
        ' one sensitivity row per antibiotic.
        Sql("INSERT INTO labmicrobiology (bmc_slno, bmc_cnt, mrn_line, mic_desc, bmd_coll, smc_desc, mrc_fluidtype, orc_desc1, grc_desc1, anc_desc, mrc_sen1, anc_minimum) VALUES " &
            "(@p0, 3, 1, 'Culture', '2024-03-05', 'Urine', 'Midstream', 'E. coli', '10^5', 'Amikacin', 'S', '17'), (@p0, 3, 2, 'Culture', '2024-03-05', 'Urine', 'Midstream', 'E. coli', '10^5', 'Ampicillin', 'R', '14')", s)
        Sql("INSERT INTO labglucosetolerance VALUES (@p0, 4, 1, '2024-03-05 08:00', 'Fasting', '92', 'mg/dL', '70-110', 'Nil', 'g'), (@p0, 4, 2, '2024-03-05 09:00', 'One hour', '160', 'mg/dL', '140-180', 'Trace', 'g')", s)
        Sql("INSERT INTO labdifferentialcount VALUES (@p0, 5, '61', '31', '3', '4', '1', '0', '0', '0', '0', 'no blasts')", s)
        ' chr(10) puts a newline into the free text, which is expected as <br />. The literal <b>
        ' must come out escaped as &lt;b&gt;.
        Sql("INSERT INTO labfreeform VALUES (@p0, 6, 'Line one' || chr(10) || 'Line two <b>')", s)
        ' The RTF hex escape \'e9 is expected as the numeric entity &#233;, and \par splits the
        ' text into two printed paragraphs.
        Sql("INSERT INTO labformattedresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, scandata, impression, tsc_addendumentered) VALUES " &
            "(@p0, 7, 'FMT', 'FMT', '{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0 Caf\''e9 finding\par Second para}', '{\rtf1\ansi Impression normal}', 'Y')", s)
        Sql("INSERT INTO labstool VALUES (@p0, 8, 'Pus 2-3', 'Nil', 'Ova absent', 'Cyst absent', 'None', 'Mucus', 'Occult negative')", s)
        ' The value '>39' is expected escaped as &gt;39 in the HTML.
        Sql("INSERT INTO labsemen (bmc_slno, bmc_cnt, colour, volume, act_motle_first, normal_forms, pus_cells, abs_sperm_normal) VALUES (@p0, 9, 'Greyish', '2.5 ml', '55%', '40%', '1-2', '>39')", s)
        Sql("INSERT INTO laburinemicro VALUES (@p0, 10, '3-4', '1-2', 'Few', 'Oxalate', 'No cast', 'No parasite', 'Urine ok')", s)
        Sql("INSERT INTO labcytology VALUES (@p0, 11, 'CYT', 'Pap smear', 'NILM cytology')", s)
        Dim ins As String = NewKey("I")
        ' The page reaches this insurance through the consultation row below, and its policy
        ' number is expected on the Member ID line.
        Sql("INSERT INTO insurance (ins_slno, pt_no, policynumber, insurancememberid) VALUES (@p0, @p1, 'POL-9', '')", ins, ptNo)
        ' VisitNo V1 in Visit matches this row, which links the doctor and the insurance to this
        ' print.
        Sql("INSERT INTO opconsult (opnkey, visitslno, patientno, doctorcode, insuranceslno) VALUES (@p0, 'V1', @p1, @p2, @p3)", NewNumber(), ptNo, doCode, ins)

        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=LAB&PT_NO=" & ptNo & "&DoCode=" & doCode & Visit)
        Dim text As String = PlainText(html)
        Assert.Contains("Dora Labtest", html)
        Assert.Contains("Ravi Path MD", text)
        Assert.Contains("Member ID POL-9", text)
        Assert.Contains("IMM test Positive Negative (NR) Borderline 1 - 5 verified IMM", text)
        Assert.Contains("Investigation status remarks : Seen &amp; noted", text)
        For Each part As String In {"Specimen#: Skin piece", "LAB-42", "Specimen#: Second piece", "Right arm", "Second lipoma", "Left arm", "Lump", "Lipoma?", "2 cm grey", "Fat cells", "Benign lipoma", "No malignancy",
                                    "Footer Note: Histo footer note Addendum: Histo addendum",
                                    "Investigation: Culture", "1.E. coli 1.10^5", "Amikacin S 17", "Ampicillin R 14",
                                    "Fasting 92 mg/dL 70-110 Nil g One hour 160 mg/dL 140-180 Trace g",
                                    "61 31 3 4 1 0 0 0 0 no blasts", "Line one<br />Line two &lt;b&gt;",
                                    "Caf&#233; finding", "Second para", "Impression: ", "Impression normal", "Formatted footer note", "Addendum:Formatted addendum",
                                    "Pus 2-3 Nil Ova absent Cyst absent None Mucus Occult negative",
                                    "Colour: Greyish", "Volume: 2.5 ml", "Actively Motile 55%", "Normal Forms 40%", "Pus Cells 1-2", "&gt;39",
                                    "3-4 1-2 Few Oxalate No cast No parasite Urine ok", "Pap smear", "NILM cytology"}
            ' Parts that hold a tag or an entity are matched against the raw HTML, so they compare
            ' exactly as the page emits them. All other parts are matched against the flattened
            ' text, where cells run together separated by single spaces.
            Assert.Contains(part, If(part.Contains("<") OrElse part.Contains("&"), html, text))
        Next
    End Sub

    ''' <summary>
    ''' Checks that numeric results are flagged against the normal range, that restricted results
    ''' are withheld, that the PDF variant is produced and that the date window filters lines.
    ''' </summary>
    <Fact>
    Public Sub LabMarksValuesOutOfRangeAndRestrictsHiddenResults()
        Dim doCode As String = Nothing, ptNo As String = NewPatient(doCode), s As String = NewKey("S")
        LabTest(ptNo, s, 1, "GLU", "N")
        LabTest(ptNo, s, 2, "HB", "N")
        LabTest(ptNo, s, 3, "HIV", "N")
        Sql("UPDATE labresult SET tsn_result = CASE bmc_cnt WHEN 1 THEN 90 WHEN 2 THEN 9.5 ELSE 777 END, tsn_from_norm = CASE bmc_cnt WHEN 1 THEN 70 ELSE 12 END, " &
            "tsn_to_norm = CASE bmc_cnt WHEN 1 THEN 110 ELSE 16 END, tsc_resulthide = CASE bmc_cnt WHEN 3 THEN 'Y' ELSE 'N' END WHERE bmc_slno = @p0", s)
        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=LAB&PT_NO=" & ptNo & "&DoCode=" & doCode & Visit)
        Assert.Contains("<td  class='TableData FB'>90  </td><td class='TableData'>70-110</td>", html)
        Assert.Contains("<span style='color:red'>9.5  </span></td><td class='TableData'>12-16</td>", html)
        ' The hidden line keeps its result cell, with the title Restricted Result, and the next
        ' assertion checks that 777 never appears.
        Assert.Contains("HIV test</td><td  class='TableData FB' title='Restricted Result'>", html)
        Assert.DoesNotContain(">777", html)
        ' With Pdfprint=Y the same request returns a PDF. The body is read as single-byte text and
        ' must end with the %%EOF trailer.
        Using response As Net.HttpWebResponse = Send("/EMR/PrintPreview.aspx?Page=LAB&PT_NO=" & ptNo & "&DoCode=" & doCode & Visit & "&Pdfprint=Y"),
              reader As New IO.StreamReader(response.GetResponseStream(), Text.Encoding.GetEncoding(1252))
            Assert.EndsWith("%%EOF", reader.ReadToEnd())
        End Using
        ' A window that begins on the day after the sample drops every line of that sample.
        Assert.DoesNotContain("GLU test", GetPage("/EMR/PrintPreview.aspx?Page=LAB&PT_NO=" & ptNo & "&DoCode=" & doCode & "&VisitDate=05/03/2024&ViewType=G&Fdate=06/03/2024&Tdate=07/03/2024"))
    End Sub

    ''' <summary>
    ''' A portal request made without the test sign-in carries a session value built from the
    ''' patient and hospital keys. The page is expected to render the patient only when both keys
    ''' match the request.
    ''' </summary>
    <Fact>
    Public Sub LabPrintPreviewSignsInThePortalUserOnlyWithTheSessionOfThePatientAndHospital()
        Dim doCode As String = Nothing, ptNo As String = NewPatient(doCode), s As String = NewKey("S"), ho As String = NewKey("H"), user As String = NewKey("U")
        Sql("INSERT INTO multihospital (mh_code, mhc_desc) VALUES (@p0, 'Portal Hospital')", ho)
        Sql("INSERT INTO users VALUES (@p0, 'portal user', @p1)", user, ho)
        Sql("INSERT INTO portalsettings (mh_code, psc_defportaluscode) VALUES (@p0, @p1)", ho, user)
        ' ON CONFLICT lets repeated runs share the TH row. Giving TH portal settings as well means
        ' the last request differs from the first only in the hospital the session was made for.
        Sql("INSERT INTO portalsettings VALUES ('TH', 'TESTUSER') ON CONFLICT DO NOTHING")
        LabTest(ptNo, s, 1, "GLU", "N")
        Sql("UPDATE labresult SET tsn_result = 93 WHERE bmc_slno = @p0", s)
        Dim path As String = "/EMR/PrintPreview.aspx?Page=LABPRINTPREVIEW&HoCode=" & ho & "&PT_NO=" & ptNo & "&DoCode=" & doCode & Visit & "&Session="
        ' ApiSession(ptNo & ho) makes the session for this patient at this hospital. signIn:=False
        ' leaves the test user out of the request.
        Dim text As String = PlainText(GetPage(path & ApiSession(ptNo & ho), signIn:=False))
        Assert.Contains("Portal Hospital", text)
        Assert.Contains("Dora Labtest", text)
        Assert.Contains("GLU test 93", text)
        ' The hospital's default portal user, stored as 'portal user', is expected on the page
        ' title-cased.
        Assert.Contains("Portal User", text)
        ' Adding an X inside the session value, or switching HoCode to TH while keeping the
        ' original session, yields a page without the patient.
        Assert.DoesNotContain("Dora Labtest", GetPage(path & ApiSession(ptNo & "X" & ho), signIn:=False))
        Assert.DoesNotContain("Dora Labtest", GetPage(path.Replace("HoCode=" & ho, "HoCode=TH") & ApiSession(ptNo & ho), signIn:=False))
    End Sub

    ''' <summary>Two scans of the patient: an RTF chest X-ray on 4 March 2024 (bill serial 1) and an HTML ultrasound on 5 March (serial 2).</summary>
    Private Shared Function TwoScans(ByRef doCode As String, ByRef bill As String) As String
        Dim ptNo As String = NewPatient(doCode)
        bill = NewKey("B")
        ' Serial 1 is RTF (resultformatinhtml N) with an RTF impression and a doctor remark.
        ' Serial 2 is HTML with no impression and no remark.
        Sql("INSERT INTO scanresult (bill_no, serial, pt_no, pd_code, scan_date, pgc_desc, pdc_desc, scandata, impression, resultformatinhtml, doctorviewremarks) VALUES " &
            "(@p0, '1', @p1, 'XR', '2024-03-04 09:00', 'X-Ray', 'Chest X-Ray', '{\rtf1\ansi Lungs are clear\par Heart normal}', '{\rtf1 No active disease}', 'N', 'Seen by doctor'), " &
            "(@p0, '2', @p1, 'US', '2024-03-05 09:00', 'Ultrasound', 'Abdomen US', '<div>Liver normal size</div>', NULL, 'Y', NULL)", bill, ptNo)
        Return ptNo
    End Function

    ''' <summary>
    ''' With BillNo and Serial the page prints that one scan. Without them it prints the latest scan
    ''' that falls inside the Visit window.
    ''' </summary>
    <Fact>
    Public Sub RadiologyPrintsTheScanOfTheBillOrTheLatestOfThePeriod()
        Dim doCode As String = Nothing, bill As String = Nothing, ptNo As String = TwoScans(doCode, bill)
        Dim byBill As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=RADIOLOGY&PT_NO=" & ptNo & "&DoCode=" & doCode & "&VisitDate=05/03/2024&BillNo=" & bill & "&Serial=1"))
        Assert.Contains("Dora Labtest", byBill)
        Assert.Contains("Doctor Viewed Remarks Seen by doctor X-Ray Test : Chest X-Ray Scan Date :04/03/2024", byBill)
        Assert.Contains("Lungs are clear Heart normal", byBill)
        ' The converted RTF impression carries a style rule whose text survives flattening. That
        ' is why the rule's text sits between "Impression" and the impression words.
        Assert.Contains("Impression p { margin: 0; } No active disease", byBill)
        ' Both scans fall inside the Visit window, but only the newer ultrasound is printed.
        Dim latest As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=RADIOLOGY&PT_NO=" & ptNo & "&DoCode=" & doCode & Visit))
        Assert.Contains("Ultrasound Test : Abdomen US Scan Date :05/03/2024 Liver normal size", latest)
        Assert.DoesNotContain("Lungs are clear", latest)
    End Sub

    <Fact>
    Public Sub RadiologyFormatIPrintsEveryScanOfThePeriod()
        Dim doCode As String = Nothing, bill As String = Nothing, ptNo As String = TwoScans(doCode, bill)
        ' The ampersand checks that the remark comes back HTML-encoded.
        Sql("UPDATE scanresult SET doctorviewremarks = 'Seen & signed' WHERE bill_no = @p0 AND serial = '2'", bill)
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=RADIOLOGY&RadFormat=FormatI&PT_NO=" & ptNo & "&DoCode=" & doCode & Visit))
        Assert.Contains("Doctor Viewed Remarks Seen &amp; signed", text)
        Assert.Contains("Dora Labtest", text)
        ' FormatI prints every scan in the window, newest first, so the ultrasound's date comes
        ' before the X-ray's date.
        Assert.Contains("Examination Date : 05/03/2024 Liver normal size Examination Date : 04/03/2024", text)
        Assert.Contains("Lungs are clear Heart normal Impression p { margin: 0; } No active disease", text)
    End Sub

    <Fact>
    Public Sub RadiologyOrderListsTheVisitsOrdersWithLaterOnesAsFutureOrders()
        Dim doCode As String = Nothing, ptNo As String = NewPatient(doCode)
        ' Three orders for visit V1: the first one inserted has a later date, and the other two
        ' fall on the visit date. The page is expected to number the visit-date orders 1 and 2 in
        ' insertion order and to list the later order under Future Orders as 3.
        Sql("INSERT INTO graphicalradiology VALUES (@p0, 'V1', @p1, '2024-03-12', '70450', 'Head', 'CT Head', 'Axial', '3', 'Headache & vomiting', 'Plain', 300), " &
            "(@p0, 'V1', @p1, '2024-03-05', '71045', 'Chest', 'Chest X-Ray', 'PA', '1', 'Cough', 'Erect film', 100), " &
            "(@p0, 'V1', @p1, '2024-03-05', '74018', 'Abdomen', 'Abdomen X-Ray', 'AP', '1', 'Pain', 'Supine', 120)", ptNo, doCode)
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=RADIOLOGYORDER&PT_NO=" & ptNo & "&DoCode=" & doCode & "&VisitDate=05/03/2024&VisitNo=V1"))
        Assert.Contains("Radiology Order", text)
        Assert.Contains("Dora Labtest", text)
        Assert.Contains("05/03/2024 1 71045 Chest CPT Desc : Chest X-Ray PA 1 Cough Erect film 100 2 74018 Abdomen CPT Desc : Abdomen X-Ray AP 1 Pain Supine 120 " &
                        "Future Orders 12/03/2024 3 70450 Head CPT Desc : CT Head Axial 3 Headache &amp; vomiting Plain 300", text)
        ' The signature joins docname, docqualification and docspeciality from the doctor row that
        ' NewPatient creates.
        Assert.Contains("Electronically signed by Dr. Ravi Path, MD, Pathology", text)
        ' Visit V2 has no orders, so the patient header still prints but the order table heading
        ' does not.
        Dim none As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=RADIOLOGYORDER&PT_NO=" & ptNo & "&DoCode=" & doCode & "&VisitDate=05/03/2024&VisitNo=V2"))
        Assert.Contains("Dora Labtest", none)
        Assert.DoesNotContain("CPT Code", none)
    End Sub
End Class
