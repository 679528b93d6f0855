Imports System.Net

''' <summary>
''' Checks the medico-legal, surgery and consent printouts of PrintPreview.aspx. Each test seeds its
''' own rows, requests the page by its Page parameter and looks for expected phrases, either in the
''' raw HTML or in its PlainText form.
''' </summary>
Public Class CertificateTests
    ''' <summary>
    ''' Seeds one patient and one doctor, returns the patient number and hands the doctor code back
    ''' through doCode. The doctor is always the same Surgery specialist, whom the surgery tests
    ''' below expect to see as the surgeon. The patient's name comes from the caller, so each test
    ''' can find its own printout.
    ''' </summary>
    Private Shared Function NewPatientAndDoctor(ByVal name As String, ByRef doCode As String) As String
        Dim ptNo As String = NewKey("PT")
        doCode = NewKey("DR")
        Sql("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptd_dob, ptd_date) VALUES (@p0, @p1, 'M', '1980-02-03', '2020-01-01')", ptNo, name)
        Sql("INSERT INTO doctor (do_code, docname, salutation, docqualification, docspeciality, departmentname) VALUES (@p0, 'GRACE HOPPER', 'Dr', 'MBBS', 'Surgery', 'orthopaedics')", doCode)
        Return ptNo
    End Function

    ''' <summary>
    ''' Requests the certificate of visit V1 as an outpatient. An empty type gives the accident
    ''' register cum wound certificate, and type form2 gives the medico-legal report (see 298). The
    ''' values go into the query unencoded, so keys must hold only URL-safe characters.
    ''' </summary>
    Private Shared Function WoundCertificate(ByVal ptNo As String, ByVal doCode As String, ByVal arSlNo As String, Optional ByVal type As String = "") As String
        Return GetPage("/EMR/PrintPreview.aspx?Page=WOUNDCERTIFICATE&pt_no=" & ptNo & "&VisitNo=V1&DoCode=" & doCode & "&OPIP=OP&ArSlno=" & arSlNo & "&type=" & type)
    End Function

    ''' <summary>
    ''' Posts to the page's SavePrintCount web method with the arguments wrapped in a paramData
    ''' object, named after the method's parameter. It returns the raw response body, so callers can
    ''' look for a quoted true or false. The JSON is built by concatenation, so the values must not
    ''' contain quotes.
    ''' </summary>
    Private Shared Function SavePrintCount(ByVal arSlNo As String, ByVal ptNo As String) As String
        Dim body As String = "{""paramData"":{""ArSlno"":""" & arSlNo & """,""PtNo"":""" & ptNo & """,""visitNo"":""V1"",""Rights"":""D""}}"
        Using response As HttpWebResponse = Send("/EMR/PrintPreview.aspx/SavePrintCount", False, "POST", body, "application/json; charset=utf-8"), reader As New IO.StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Seeds a patient, a doctor and an accident register row for visit V1 that fills every field
    ''' the certificate prints, and returns the register's serial number. The patient and doctor
    ''' keys come back through the ByRef arguments.
    ''' </summary>
    Private Shared Function NewAccidentRegister(ByRef ptNo As String, ByRef doCode As String) As String
        ptNo = NewPatientAndDoctor("DAVE TESTER", doCode)
        Dim arSlNo As String = NewKey("AR")
        Sql("INSERT INTO accidentregister (ar_slno, pt_no, vs_slno, do_code, pt_type, ptname, ptage, ptsex, cause, clinicalinj, dtexam, dying, policestation, doi, medofficer, paytype, payno) " &
            "VALUES (@p0, @p1, 'V1', @p2, 'OP', 'DAVE TESTER', '44', 'M', 'Fall from ladder', 'Cut on left arm', '2024-03-05 14:05:09', true, 'Central Station', '2024-03-06', 'Hopper', 'DD', '12345')", arSlNo, ptNo, doCode)
        Return arSlNo
    End Function

    <Fact>
    Public Sub WoundCertificatePrintsTheAccidentRegisterOfTheVisit()
        Dim ptNo As String = Nothing, doCode As String = Nothing
        Dim arSlNo As String = NewAccidentRegister(ptNo, doCode)
        Dim text As String = PlainText(WoundCertificate(ptNo, doCode, arSlNo))
        Assert.Contains("ACCIDENT REGISTER CUM WOUND CERTIFICATE (As Per Hospital Records)", text)
        ' A worked example of the formatting: the examination time stored as 14:05:09 prints as
        ' 02:05:09 PM after a day-first date, and the sex code M prints as Male. The boolean dying
        ' flag below prints as Yes.
        Assert.Contains("Date and time of examination 05/03/2024 02:05:09 PM Name DAVE TESTER Age / Sex 44 / Male", text)
        Assert.Contains("Cause Fall from ladder Clinical injuries Cut on left arm", text)
        Assert.Contains("Dying declaration Yes", text)
        Assert.Contains("Police station Central Station", text)
        Assert.Contains("Payment DD DD No : 12345", text)
        ' The medical officer field holds only a surname, and the printout prefixes it with Dr.
        ' and no space. The injury date is printed day-first.
        Assert.Contains("Date 06/03/2024 Medical officer Dr.Hopper", text)
        Assert.Contains("Institution Test Hospital", text)
    End Sub

    <Fact>
    Public Sub SavedPrintsNumberTheNextCopyButNotTheMedicoLegalReport()
        Dim ptNo As String = Nothing, doCode As String = Nothing
        Dim arSlNo As String = NewAccidentRegister(ptNo, doCode)
        ' Each successful save answers a quoted true, and the copy heading then names the next
        ' copy: one save gives SECOND and two give THIRD. The two spaces before COPY are part of
        ' the expected raw HTML.
        Assert.Contains("""true""", SavePrintCount(arSlNo, ptNo))
        Assert.Contains("WOUND CERTIFICATE(SECOND  COPY)", WoundCertificate(ptNo, doCode, arSlNo))
        Assert.Contains("""true""", SavePrintCount(arSlNo, ptNo))
        ' An empty register number answers false. The THIRD heading that follows shows that the
        ' failed call did not raise the count.
        Assert.Contains("""false""", SavePrintCount("", ptNo))
        Assert.Contains("WOUND CERTIFICATE(THIRD  COPY)", WoundCertificate(ptNo, doCode, arSlNo))
        ' The form2 variant is the medico-legal report of the same register row. The test only
        ' checks that it carries its title and the patient's name.
        Dim form2 As String = WoundCertificate(ptNo, doCode, arSlNo, "form2")
        Assert.Contains("Medico-Legal Report", form2)
        Assert.Contains("DAVE TESTER", form2)
    End Sub

    <Fact>
    Public Sub AVisitWithNoCertificateOrIntimationPrintsNoForm()
        ' The visit has no accident register row for the given serial and no police intimation
        ' row, so neither page may print its heading or the hospital name.
        Dim doCode As String = Nothing
        Dim ptNo As String = NewPatientAndDoctor("ERIN TESTER", doCode)
        Dim html As String = WoundCertificate(ptNo, doCode, NewKey("AR"))
        Assert.DoesNotContain("WOUND CERTIFICATE", html)
        Assert.DoesNotContain("Test Hospital", html)
        html = GetPage("/EMR/PrintPreview.aspx?Page=POLICEINTIMATION&pt_no=" & ptNo & "&VisitNo=V1&DoCode=" & doCode)
        Assert.DoesNotContain("POLICE INTIMATION FORM", html)
        Assert.DoesNotContain("Test Hospital", html)
    End Sub

    <Fact>
    Public Sub PoliceIntimationPrintsTheFormWithTheChosenOptionChecked()
        Dim doCode As String = Nothing
        Dim ptNo As String = NewPatientAndDoctor("FRANK TESTER", doCode)
        ' Option 2 is the admission choice, and its two data fields fill the ward and floor
        ' blanks. The time stored as 14:05:00 is expected as 02:05 PM, without the seconds the
        ' wound certificate shows.
        Sql("INSERT INTO policeintimation (pirefno, pt_no, vs_slno, do_code, pito, pidate, piptname, piptage, piptaddr1, piptcmo, pioption, pidata1, pidata2) " &
            "VALUES (@p0, @p1, 'V1', @p2, 'SHO Central', '2024-03-05 14:05:00', 'FRANK TESTER', '51', '2 Elm Street', 'Dr Lee', '2', 'Orchid', '3rd')", NewKey("PI"), ptNo, doCode)
        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=POLICEINTIMATION&pt_no=" & ptNo & "&VisitNo=V1&DoCode=" & doCode)
        Dim text As String = PlainText(html)
        Assert.Contains("POLICE INTIMATION FORM", text)
        Assert.Contains("Date: 05/03/2024 Time: 02:05 PM To: SHO Central", text)
        Assert.Contains("Name FRANK TESTER, age 51, of 2 Elm Street", text)
        Assert.Contains("Casualty medical officer: Dr Lee", text)
        ' This assertion runs on the raw HTML because the checkbox state lives in attributes. The
        ' pattern allows whitespace around the underlined ward and floor values.
        Assert.Matches("checked disabled/> Is being admitted to the hospital in <u>\s*Orchid\s*</u>ward<u>\s*3rd\s*</u>floor", html)
        ' Exactly one box is checked: the chosen option, and none of the others.
        Assert.Equal(1, System.Text.RegularExpressions.Regex.Matches(html, "checked disabled").Count)
    End Sub

    ''' <summary>
    ''' Seeds a surgery request positionally, so the values must follow the table's column order. A
    ''' scheduled request gets a procedure time of 08:30 and a special request; otherwise both are
    ''' NULL. CObj types both branches of If as Object, so a Date or String and DBNull.Value can
    ''' share one expression.
    ''' </summary>
    Private Shared Function NewSurgeryRequest(ByRef ptNo As String, ByRef doCode As String, ByVal scheduled As Boolean) As String
        ptNo = NewPatientAndDoctor("GINA TESTER", doCode)
        Dim srSlNo As String = NewKey("SR")
        Sql("INSERT INTO surgeryrequest VALUES (@p0, @p1, @p2, '2024-03-01 10:00:00', 'Left knee arthroscopy', @p3, '2', 'General anaesthesia', @p4, 'Cash')",
            srSlNo, ptNo, doCode, If(scheduled, CObj(New Date(2024, 3, 10, 8, 30, 0)), DBNull.Value), If(scheduled, CObj("Implant kit"), DBNull.Value))
        Return srSlNo
    End Function

    <Fact>
    Public Sub SurgeryRequestPrintsItsDiagnosesAllergiesAndProcedure()
        Dim ptNo As String = Nothing, doCode As String = Nothing
        Dim srSlNo As String = NewSurgeryRequest(ptNo, doCode, True)
        ' The diagnosis rows belong to two surgery codes under the same request. The page is asked
        ' for S1 only, so the S2 row's text must not appear (349). The M23.2 row is expected under
        ' Secondary Diagnosis, preceded by a ? in the plain text.
        Sql("INSERT INTO surgerydiagnosis VALUES (@p0, 'S1', 'M17.1', 'Osteoarthritis of knee', 1, 0), (@p0, 'S1', 'M23.2', 'Meniscus derangement', 2, 1), (@p0, 'S2', 'Z99', 'Other surgery', 1, 0)", srSlNo)
        ' Seeds one drug allergy (type D, with drug and brand) and one other allergy (type X, with
        ' category and item). The printout title-cases them as Name (Brand) and Category (Item).
        Sql("INSERT INTO allergies VALUES (@p0, @p2, 'D', 'penicillin', 'amoxil', NULL, NULL), (@p1, @p2, 'X', NULL, NULL, 'food', 'peanuts')", NewKey("AL"), NewKey("AL"), ptNo)
        ' The patient name is seeded in capitals and expected title-cased. The request date keeps
        ' its seconds and AM/PM.
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=SURGERYREQUESTDETAILS&PT_NO=" & ptNo & "&DoCode=" & doCode & "&SrSlno=" & srSlNo & "&srCode=S1"))
        Assert.Contains("Name Gina Tester", text)
        Assert.Contains("Date:01/03/2024 10:00:00 AM Surgeon:GRACE HOPPER", text)
        Assert.Contains("Principal Diagnosis M17.1 - Osteoarthritis of knee Secondary Diagnosis ? M23.2 - Meniscus derangement", text)
        Assert.DoesNotContain("Other surgery", text)
        Assert.Contains("Allergic to 1. Penicillin (Amoxil) Other Allergies 1. Food (Peanuts)", text)
        ' The duration stored as 2 prints as 2Hrs. The procedure date and time come from the
        ' scheduled timestamp.
        Assert.Contains("Left knee arthroscopy Date of Procedure: 10/03/2024 Time of Procedure: 08:30:00 AM Duration of procedure: 2Hrs Anesthesia Required: General anaesthesia", text)
        Assert.Contains("Special Requests: (Instruments,implants,blood,etc.) Implant kit Payment Type: Cash", text)
    End Sub

    <Fact>
    Public Sub AnUnscheduledSurgeryRequestIsNonConfirmedWithNoSpecialRequests()
        Dim ptNo As String = Nothing, doCode As String = Nothing
        Dim srSlNo As String = NewSurgeryRequest(ptNo, doCode, False)
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=SURGERYREQUESTDETAILS&PT_NO=" & ptNo & "&DoCode=" & doCode & "&SrSlno=" & srSlNo & "&srCode=S1"))
        ' With a NULL procedure time, both the date and the time read Non-Confirmed. With no
        ' special request, the whole Special Requests line is left out, while the payment type
        ' still prints.
        Assert.Contains("Date of Procedure: Non-Confirmed Time of Procedure: Non-Confirmed", text)
        Assert.DoesNotContain("Special Requests", text)
        Assert.Contains("Payment Type: Cash", text)
    End Sub

    <Fact>
    Public Sub SurgeryDeclarationPrintsTheDeclarationWithWardCostAndSurgeries()
        Dim doCode As String = Nothing
        Dim ptNo As String = NewPatientAndDoctor("HANK TESTER", doCode)
        Dim tbSlNo As String = NewKey("TB"), ipNo As String = NewKey("IP")
        ' The admission supplies the ward and bed, and the declaration row links the doctor, the
        ' IP number and the dates. The admission history row supplies the estimated cost.
        Sql("INSERT INTO ipadmission VALUES (@p0, @p1, 'Ward Seven', 'B-12')", ipNo, ptNo)
        Sql("INSERT INTO surgerydeclaration VALUES (@p0, @p1, @p2, '2024-03-05', 'Orthopaedics', 'Torn meniscus', 'Married', 'Bleeding', '2024-03-12 09:00', 'I', @p3)", tbSlNo, ptNo, doCode, ipNo)
        ' The two surgery items are expected joined by a comma with no space.
        Sql("INSERT INTO surgerydeclarationitem VALUES (@p0, 'A', 'Arthroscopy'), (@p0, 'B', 'Meniscectomy')", tbSlNo)
        Sql("INSERT INTO admissionhistory VALUES (@p0, @p1, 'IP', '45000')", ptNo, ipNo)
        ' The date parameter is written day-first, for the same day as the declaration row's date.
        Dim text As String = PlainText(GetPage("/EMR/PrintPreview.aspx?Page=SURGERYDECLARATIONFORM&PT_NO=" & ptNo & "&DoCode=" & doCode & "&IPNo=" & ipNo & "&date=05/03/2024&TbSlno=" & tbSlNo))
        Assert.Contains("Name Hank Tester", text)
        Assert.Contains("IP No " & ipNo & " Ward / Bed Ward Seven / B-12", text)
        ' The surgery timestamp prints as a date only here, unlike the consent at 398, which keeps
        ' the time.
        Assert.Contains("Surgeon GRACE HOPPER Marital status Married Diagnosis Torn meniscus Surgery date 12/03/2024", text)
        Assert.Contains("Surgery Arthroscopy,Meniscectomy Estimated cost 45000 Major complications Bleeding", text)
    End Sub

    ''' <summary>
    ''' Seeds a consent under a code from NewNumber. The ipNo argument fills the consent's third
    ''' column and may hold an IP number (389) or a visit number (402), and the doctor code is bound
    ''' to two columns. Two procedures of type S and one of type A let the tests see the Type filter
    ''' at work.
    ''' </summary>
    Private Shared Function NewConsent(ByRef ptNo As String, ByRef doCode As String, ByVal ipNo As String) As Long
        ptNo = NewPatientAndDoctor("IRIS TESTER", doCode)
        Dim code As Long = NewNumber()
        Sql("INSERT INTO consent VALUES (@p0, @p1, @p2, @p3, 'Knee surgery under GA', @p3, '2024-03-12 09:00')", code, ptNo, ipNo, doCode)
        Sql("INSERT INTO consentprocedure VALUES (@p0, 'S', 'Arthroscopy'), (@p0, 'S', 'Meniscectomy'), (@p0, 'A', 'Anaesthesia')", code)
        Return code
    End Function

    <Fact>
    Public Sub InformedConsentPrintsTheConsentAndItsProcedures()
        Dim ptNo As String = Nothing, doCode As String = Nothing, ipNo As String = NewKey("IP")
        Dim code As Long = NewConsent(ptNo, doCode, ipNo)
        Sql("INSERT INTO ipadmission VALUES (@p0, @p1, 'Ward Nine', 'C-3')", ipNo, ptNo)
        ' With Type=S, only the two S procedures should be listed; the type A one is left out of
        ' the joined list.
        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=INFORMEDCONSENT&PT_NO=" & ptNo & "&DoCode=" & doCode & "&IPNo=" & ipNo & "&consentcode=" & code & "&Type=S")
        Dim text As String = PlainText(html)
        Assert.Contains("Name Iris Tester", text)
        Assert.Contains("Ward / Bed Ward Nine / C-3", text)
        Assert.Contains("Surgeon GRACE HOPPER (" & doCode & ") Surgery date 12/03/2024 09:00:00 AM Treatment Knee surgery under GA Procedures Arthroscopy,Meniscectomy ", text)
        ' In English mode, the Malayalam consent text is still rendered, but inside a hidden div.
        Assert.Contains("<div style=""display:none;"">Consent (Malayalam text)", html)
    End Sub

    <Fact>
    Public Sub InformedConsentWithoutAnIPNoIsTheConsentOfTheVisitInMalayalam()
        Dim ptNo As String = Nothing, doCode As String = Nothing, visitNo As String = NewKey("V")
        Dim code As Long = NewConsent(ptNo, doCode, visitNo)
        ' With no IPNo and no admission row, the IP number and ward/bed fields print empty, so
        ' their labels run together in the plain text. Language=M hides the English consent
        ' instead.
        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=INFORMEDCONSENT&PT_NO=" & ptNo & "&DoCode=" & doCode & "&visitno=" & visitNo & "&consentcode=" & code & "&Type=S&Language=M")
        Assert.Contains("IP No Ward / Bed / Doctor", PlainText(html))
        Assert.Contains("Treatment Knee surgery under GA", PlainText(html))
        Assert.Contains("<div style=""display:none;"">I consent", html)
    End Sub
End Class
