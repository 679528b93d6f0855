Imports System.Net

''' <summary>
''' Each test builds its own patient, doctor and visit rows, then reads the plain text or the raw
''' html of one print page and checks the lines it expects.
''' </summary>
Public Class EyeSkinTests

    ''' <summary>A new patient and a new doctor; returns {ptNo, doCode, visitNo}.</summary>
    Private Shared Function PatientAndDoctor(ByVal name As String) As String()
        ' Returns the keys in the order patient, doctor, visit, so callers read k(0), k(1) and
        ' k(2) that way. No visit row is inserted: the visit key only appears as the visit column
        ' of later rows.
        Dim keys As String() = {NewKey("PT"), NewKey("DR"), NewKey("V")}
        ' The patient is female and her name is stored in capitals. The spectacle slip is expected
        ' to show it as "Ms. EVE OPTIC", while the summaries show it title-cased, as in "Eve
        ' Summary".
        Sql("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptd_dob, ptd_date, ptc_loadd1, ptc_loadd3, ptc_mobile) VALUES (@p0, @p1, 'F', '1980-02-03', '2020-01-01', '3 Lens Lane', 'Glasstown', '555-0199')", keys(0), name)
        ' The salutalias 'Dr.' and the qualification are what the summaries print as "Dr. Iris
        ' Seer MS Ophth".
        Sql("INSERT INTO doctor (do_code, docname, salutation, salutalias, docqualification, docspeciality, departmentname) VALUES (@p0, 'Iris Seer', 'Dr', 'Dr.', 'MS Ophth', 'Ophthalmology', 'Eye')", keys(1))
        Return keys
    End Function


    ''' <summary>An eye examination of the visit: right distance +1.25/-0.50 x 90, old layout right near 1.50 with no sign.</summary>
    Private Shared Sub EyeExam(ByVal k As String(), ByVal code As Long, ByVal advice As String)
        ' Every exam inserts the same user, so ON CONFLICT DO NOTHING lets a second call, in the
        ' same test or a later one, pass. The prints show this user as "Entered by nurse first".
        Sql("INSERT INTO users VALUES ('EYEUSER1', 'nurse first', 'TH') ON CONFLICT DO NOTHING")
        ' One row holds both layouts. The eec_ columns feed the new layout: right near 2 prints as
        ' "+2.00 (Add)". The signed sp_, cyl_ and near_ columns feed the old layout: right_near
        ' 1.5 has no near_right_plus sign, while left_near 2 has '+'.
        Sql("INSERT INTO eyeexamination (eye_code, pt_no, vsc_slno, do_code, eec_dvrsph, eec_dvrcyl, een_dvraxis, eec_dvrvision, eec_nvrsph, eec_dvlsph, eec_dvlvision, eec_nvlsph, eec_ipd, eec_advice, " &
            "sphright_plus, sp_right_val, cylright_plus, cyl_right_val, cyl_right_axis, right_near, near_left_plus, left_near, ant_right_remark, ant_left_remark, usc_code) " &
            "VALUES (@p0, @p1, @p2, @p3, 1.25, -0.5, 90, '6/6', 2, -0.75, '6/9', 2.5, '62', @p4, '+', 1.25, '-', 0.5, 90, 1.5, '+', 2, 'Clear cornea', 'Mild cataract', 'EYEUSER1')",
            code, k(0), k(2), k(1), advice)
    End Sub

    ''' <summary>The visit's consultation with two services and two medicines.</summary>
    Private Shared Sub ServicesAndMedicines(ByVal k As String())
        ' One consultation key ties the services and the medicines to the visit through visitslno.
        Dim opnKey As Integer = NewNumber()
        Sql("INSERT INTO opconsult (opnkey, visitslno, patientno, doctorcode) VALUES (@p0, @p1, @p2, @p3)", opnKey, k(2), k(0), k(1))
        ' Both rows reuse @p0, with type 1 and 2. Tonometry's NULL remark prints as nothing after
        ' its quantity.
        Sql("INSERT INTO investigation (opnkey, type, invgroup, description, cpt, qty, remarks) VALUES (@p0, 1, 'Eye', 'OCT scan', '92134', 1, 'Both eyes'), (@p0, 2, 'Eye', 'Tonometry', '92100', 2, NULL)", opnKey)
        ' The medicines print in itemslno order: dosage followed by uom, then frequency, route,
        ' period and period type.
        Sql("INSERT INTO opprescription (opnkey, itemslno, medicinename, dosage, uom, frequency, route, period, periodtypedesc) VALUES " &
            "(@p0, 1, 'Timolol drops', 1, 'drop', 'BD', 'Eye', 30, 'Days'), (@p0, 2, 'Lubricant gel', 2, 'drop', 'TDS', 'Eye', 2, 'Weeks')", opnKey)
    End Sub

    <Fact>
    Public Sub SpectaclePrescriptionPrintsTheVisitsRefraction()
        Dim k As String() = PatientAndDoctor("EVE OPTIC")
        EyeExam(k, NewNumber(), "Wear always")
        ' OPIP=OP makes the page pick the exam by patient and visit rather than by an eye code.
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=SPECTACLEPRESCRIPTION&OPIP=OP&pt_no=" & k(0) & "&VisitNo=" & k(2) & "&DoCode=" & k(1)))
        Assert.Contains("Name Ms. EVE OPTIC", text)
        ' The distance sphere 1.25 and cylinder -0.5 print signed with two decimals, and the axis
        ' is followed by the degree entity. Near 2 shows as "+2.00 (Add)".
        Assert.Contains("Right distance +1.25 -0.50 90&#176; 6/6 Right near +2.00 (Add)", text)
        Assert.Contains("Left distance -0.75 6/9 Left near +2.50 (Add)", text)
        ' The eec_ipd value '62' gets an "mm" suffix.
        Assert.Contains("IPD: 62mm", text)
        Assert.Contains("Advice: Wear always Entered by nurse first", text)
    End Sub

    <Fact>
    Public Sub OldSpectaclePrescriptionPrintsSignsAndRemarksAndAddOnlyForASignedNearValueAndNoSignWithoutAValue()
        Dim k As String() = PatientAndDoctor("EVE OLDLAYOUT")
        EyeExam(k, NewNumber(), "Recheck")
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=SPECTACLEPRESCRIPTIONOLD&OPIP=OP&pt_no=" & k(0) & "&VisitNo=" & k(2) & "&DoCode=" & k(1)))
        ' In the old layout, right near 1.5 has no sign, so it prints bare as 1.50 without
        ' "(Add)", followed by the right cylinder and axis again.
        Assert.Contains("Right distance +1.25 -0.50 90&#176; 6/6 Right near 1.50 -0.50 90&#176; ", text)
        ' Left near 2 with sign '+' is the near value printed with "(Add)".
        Assert.Contains("Left near +2.00 (Add)", text)
        Assert.Contains("Remarks: right Clear cornea, left Mild cataract Advice: Recheck", text)
        ' Clears the right distance sphere and the right near value but gives near a '+' sign, so
        ' the next print shows that a sign alone prints no near value. The left remark now holds a
        ' '<'.
        Sql("UPDATE eyeexamination SET sp_right_val = NULL, near_right_plus = '+', right_near = NULL, ant_left_remark = 'VA <6/60' WHERE pt_no = @p0", k(0))
        ' An address containing '&', to check html encoding.
        Sql("UPDATE patient SET ptc_loadd1 = 'Rose & Crown Yard' WHERE pt_no = @p0", k(0))
        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=SPECTACLEPRESCRIPTIONOLD&OPIP=OP&pt_no=" & k(0) & "&VisitNo=" & k(2) & "&DoCode=" & k(1))
        ' With no sphere, the right distance starts at the cylinder, and the signed but empty near
        ' prints only the cylinder and axis.
        Assert.Contains("Right distance -0.50 90&#176; 6/6 Right near -0.50 90&#176; ", PlainText(html))
        ' Checked on the raw html rather than PlainText, because the point is that '&' and '<'
        ' reach the page encoded.
        Assert.Contains("Rose &amp; Crown Yard", html)
        Assert.Contains("left VA &lt;6/60", html)
    End Sub

    <Fact>
    Public Sub AnOPPrintTakesTheVisitsLatestExaminationAndAnIPPrintTheOneItsEyeCodeNames()
        Dim k As String() = PatientAndDoctor("EVE TWICE")
        ' Two exams of one visit with consecutive codes; the second is the latest.
        Dim first As Long = NewNumber()
        EyeExam(k, first, "First advice")
        EyeExam(k, first + 1, "Second advice")
        Dim path As String = "/EMR/PrintPreview.aspx?Page=SPECTACLEPRESCRIPTION&pt_no=" & k(0) & "&VisitNo=" & k(2) & "&DoCode=" & k(1)
        ' The OP print shows the visit's latest exam.
        Assert.Contains("Second advice", GetPage(path & "&OPIP=OP"))
        ' The IP print ignores the latest exam and prints the one whose eye_code is passed as
        ' EyeCode.
        Dim ip As String = GetPage(path & "&OPIP=IP&EyeCode=" & first)
        Assert.Contains("First advice", ip)
        Assert.DoesNotContain("Second advice", ip)
    End Sub

    <Fact>
    Public Sub EyeExamSummaryPrintsThePatientAndTheOldLayoutExaminationUnderTheDefaultDoctorLabel()
        Dim k As String() = PatientAndDoctor("EVE SUMMARY")
        EyeExam(k, NewNumber(), "Summary advice")
        ServicesAndMedicines(k)
        ' er=1 switches the heading to "Emergency Record". VisitDate is printed as passed, not
        ' taken from the database.
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=EYEEXAMSUMMARY&er=1&Type=OP&VisitDate=01/02/2024&Pt_No=" & k(0) & "&VisitNo=" & k(2) & "&DoCode=" & k(1)))
        Assert.Contains("Emergency Record Patient ID " & k(0) & " Name Eve Summary", text)
        Assert.Contains("Visit date 01/02/2024", text)
        ' Without a doctorsettings row, the label is the default "Doctor".
        Assert.Contains("Doctor Dr. Iris Seer MS Ophth", text)
        ' This summary uses the old layout columns: signed sphere, cylinder, axis, right near
        ' 1.50, then the right anterior remark before the left side.
        Assert.Contains("Right +1.25 -0.50 90 1.50 Clear cornea Left ", text)
        ' Services are listed in insertion order with CPT, quantity and remarks; Tonometry's NULL
        ' remark leaves nothing after "2 ".
        Assert.Contains("Advice: Summary advice Additional Services Service CPT Code Quantity Remarks OCT scan 92134 1 Both eyes Tonometry 92100 2 ", text)
        Assert.Contains("Medicines Medicine Dosage Frequency Route Period Remarks Timolol drops 1 drop BD Eye 30 Days Lubricant gel 2 drop TDS Eye 2 Weeks", text)
    End Sub

    <Fact>
    Public Sub EyeExaminSummaryPrintsTheExaminationUnderTheDoctorsOwnLabel()
        Dim k As String() = PatientAndDoctor("EVE EXAMIN")
        EyeExam(k, NewNumber(), "Examin advice")
        ServicesAndMedicines(k)
        ' A doctorsettings row for this doctor replaces the default "Doctor" label with its own
        ' label.
        Sql("INSERT INTO doctorsettings (do_code, defaultdoclabel) VALUES (@p0, 'Optometrist')", k(1))
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=EYEEXAMINSUMMARY&VisitDate=01/02/2024&Pt_No=" & k(0) & "&VisitNo=" & k(2) & "&DoCode=" & k(1)))
        Assert.Contains("Patient Treatment Summary Patient ID " & k(0), text)
        Assert.Contains("Optometrist Dr. Iris Seer", text)
        ' EYEEXAMINSUMMARY uses the new layout columns: near values print signed without "(Add)",
        ' and IPD prints without "mm".
        Assert.Contains("Right distance +1.25 -0.50 90 6/6 Right near +2.00 Left distance -0.75 6/9 Left near +2.50 IPD: 62", text)
        Assert.Contains("Advice: Examin advice Additional Services", text)
        Assert.Contains("OCT scan 92134 1 Both eyes Tonometry 92100 2 Medicines", text)
        Assert.Contains("Timolol drops 1 drop BD Eye 30 Days Lubricant gel 2 drop TDS Eye 2 Weeks", text)
    End Sub

    <Fact>
    Public Sub AVisitWithNoEyeExaminationPrintsThePatientWithoutAnExamination()
        Dim k As String() = PatientAndDoctor("EVE NOEXAM")
        ' Only patient and doctor rows exist. VisitDate is empty here and absent in the second
        ' call, and the third call also drops DoCode; each must still print the patient.
        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=EYEEXAMINSUMMARY&VisitDate=&Pt_No=" & k(0) & "&VisitNo=" & k(2) & "&DoCode=" & k(1))
        Assert.Contains("Eve Noexam", html)
        ' With no exam, consultation, services or medicines, none of those sections appear.
        Assert.DoesNotContain("Eye Examination", html)
        Assert.DoesNotContain("Additional Services", html)
        Assert.DoesNotContain("Medicines", html)
        Assert.Contains("Eve Noexam", GetPage("/EMR/PrintPreview.aspx?Page=EYEEXAMINSUMMARY&Pt_No=" & k(0) & "&VisitNo=" & k(2) & "&DoCode=" & k(1)))
        Assert.Contains("Eve Noexam", GetPage("/EMR/PrintPreview.aspx?Page=EYEEXAMSUMMARY&Pt_No=" & k(0) & "&VisitNo=" & k(2)))
    End Sub

    ''' <summary>A laser hair removal record of the visit, with three medicines asked about and two treatment sessions.</summary>
    Private Shared Sub LaserRecord(ByVal k As String(), ByVal opnKey As Long, ByVal earlier As String)
        ' Positional insert, so the values follow the table's column order. The four flags N, Y,
        ' N, Y are expected to print as Pregnancy No, Bleeding Abnormality Yes, Psoriasis No and
        ' Diabetes Stable.
        Sql("INSERT INTO laserhairremoval VALUES (@p0, @p1, @p2, @p3, 'TH', @p4, 'March 2024', 'Once, 2019', NULL, 'None', 'N', 'Y', 'N', 'Y')", opnKey, k(1), k(0), k(2), earlier)
        ' Only medicines with med_taken 'Y' are printed, numbered 1 and 2, so Doxycycline comes
        ' second although it is the third row.
        Sql("INSERT INTO lasermedicine (opn_key, do_code, pt_no, vsc_slno, mh_code, med_desc, med_taken) VALUES (@p0, @p1, @p2, @p3, 'TH', 'Isotretinoin', 'Y'), " &
            "(@p0, @p1, @p2, @p3, 'TH', 'Aspirin', 'N'), (@p0, @p1, @p2, @p3, 'TH', 'Doxycycline', 'Y')", opnKey, k(1), k(0), k(2))
        ' Session dates stored as ISO print as dd/MM/yyyy, e.g. '2024-03-01' as 01/03/2024.
        ' Session 2's NULL side effect prints as nothing.
        Sql("INSERT INTO lasertreatment VALUES (@p0, @p1, @p2, @p3, 'TH', 1, '2024-03-01', '18 J/cm2', '30 ms', 'Upper lip', 'Redness', 'Tolerated well'), " &
            "(@p0, @p1, @p2, @p3, 'TH', 2, '2024-04-01', '20 J/cm2', '30 ms', 'Chin', NULL, 'Good response')", opnKey, k(1), k(0), k(2))
    End Sub

    <Fact>
    Public Sub LaserHairRemovalPrintsTheRecordTheMedicinesTakenAndTheSessions()
        Dim k As String() = PatientAndDoctor("LIA LASER")
        LaserRecord(k, NewNumber(), "3 sessions in 2023")
        ' An empty opnkey makes the page find the record by patient, visit and doctor.
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=LASERHAIRREMOVAL&opnkey=&PT_NO=" & k(0) & "&visitno=" & k(2) & "&DoCode=" & k(1)))
        Assert.Contains("Earlier Session Taken 3 sessions in 2023 Last Session Taken March 2024 H/O Herpes Simplex Once, 2019 H/O Keloidal Tendency None", text)
        Assert.Contains("Pregnancy: No Bleeding Abnormality: Yes Psoriasis: No H/O Diabetes : Stable", text)
        Assert.Contains("Slno Medicine 1 Isotretinoin 2 Doxycycline Treatment", text)
        Assert.Contains("1 01/03/2024 18 J/cm2 30 ms Upper lip Redness Tolerated well 2 01/04/2024 20 J/cm2 30 ms Chin Good response", text)
        Assert.DoesNotContain("Aspirin", text)
    End Sub

    <Fact>
    Public Sub LaserHairRemovalWithAnOpnKeyPrintsThatConsultationAndAVisitWithNoRecordPrintsTheFormWithoutOne()
        Dim k As String() = PatientAndDoctor("LIA TWICE")
        Dim first As Long = NewNumber()
        LaserRecord(k, first, "Record one")
        LaserRecord(k, first + 1, "Record two")
        ' The two records of the visit differ only in opnKey and the earlier-sessions text, so
        ' passing first + 1 must select the second alone.
        Dim text As String = GetPage("/EMR/PrintPreview.aspx?Page=LASERHAIRREMOVAL&opnkey=" & (first + 1) & "&PT_NO=" & k(0) & "&visitno=" & k(2) & "&DoCode=" & k(1))
        Assert.Contains("Record two", text)
        Assert.DoesNotContain("Record one", text)
        ' A visit key with no record still prints the patient's form, but with no record fields.
        Dim none As String = GetPage("/EMR/PrintPreview.aspx?Page=LASERHAIRREMOVAL&opnkey=&PT_NO=" & k(0) & "&visitno=" & NewKey("V") & "&DoCode=" & k(1))
        Assert.Contains("Lia Twice", none)
        Assert.DoesNotContain("Earlier Session Taken", none)
    End Sub

    <Fact>
    Public Sub GraphicalAssessmentShowsTheImagesSavedAtTheVisit()
        Dim k As String() = PatientAndDoctor("GIA GRAPHIC")
        Dim webPath As String = WebImagePath()
        ' The images go under the web folder, three levels above the test binaries, at the
        ' relative path the page uses plus the patient number, so the site can serve them.
        Dim folder As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../web", webPath.TrimStart("/"c), k(0)))
        ' The "Skin" subfolder matches the phy_desc of the image rows below.
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "Skin"))
        Try
            ' The same bytes are written as both files; only the names and the folder matter to
            ' the print.
            Dim png As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8DwHwAFBQIAX8jx0gAAAABJRU5ErkJggg==")
            IO.File.WriteAllBytes(IO.Path.Combine(folder, "Skin", "front.png"), png)
            IO.File.WriteAllBytes(IO.Path.Combine(folder, "Skin", "back.png"), png)
            ' The third row belongs to another visit and must not appear; its file is never
            ' written.
            Sql("INSERT INTO patientimage (pt_no, vsc_slno, do_code, phy_desc, filename, description) VALUES (@p0, @p1, @p2, 'Skin', 'front.png', 'Lesion front'), " &
                "(@p0, @p1, @p2, 'Skin', 'back.png', 'Lesion back <2 cm'), (@p0, 'OTHERVISIT', @p2, 'Skin', 'other.png', 'Other visit')", k(0), k(2), k(1))
            Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=GRAPHICALASESS&Pt_No=" & k(0) & "&VisitNo=" & k(2) & "&DoCode=" & k(1))
            Dim src As String = webPath & "/" & k(0) & "/Skin/"
            ' The regex requires front before back in the html, with the '<' of the second
            ' description encoded.
            Assert.Matches("<img src='" & src & "front.png' /><br /><div>Lesion front</div>[\s\S]*<img src='" & src & "back.png' /><br /><div>Lesion back &lt;2 cm</div>", html)
            Assert.DoesNotContain("Other visit", html)
            ' Fetching the printed src checks that it resolves to the file written above.
            Using response As HttpWebResponse = Send(src & "back.png")
                Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            End Using
        Finally
            ' Removes the patient's image folder whether or not the asserts pass.
            IO.Directory.Delete(folder, True)
        End Try
    End Sub
End Class
