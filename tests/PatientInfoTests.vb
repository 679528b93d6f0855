Imports System.Net

Public Class PatientInfoTests
    ''' <summary>
    ''' Creates a patient with two insurances. One runs from 30 days before to 300 days after the
    ''' database's current date, and the other ended years ago. Because the first is relative to
    ''' current_date, the expected statuses do not depend on the day the test runs.
    ''' </summary>
    Private Shared Function PatientWithTwoInsurances(ByVal name As String) As String
        Dim ptNo As String = NewKey("PT")
        Sql("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptd_dob, ptd_date) VALUES (@p0, @p1, 'F', '1990-05-04', '2020-01-01')", ptNo, name)
        Sql("INSERT INTO insurance (ins_slno, pt_no, insurancename, policyname, fromdate, todate, policynumber) VALUES " &
            "(@p0, @p1, 'Acme Current', 'Gold', current_date - 30, current_date + 300, 'POL-A'), (@p2, @p1, 'Beta Lapsed', 'Silver', '2010-01-01', '2011-01-01', 'POL-B')",
            NewKey("I"), ptNo, NewKey("I"))
        Return ptNo
    End Function

    <Fact>
    Public Sub PatientInfoPrintsThePatientAndBothInsurancesWithTheirStatus()
        Dim ptNo As String = PatientWithTwoInsurances("ALICE TESTER")
        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=PATIENTINFO&PT_NO=" & ptNo)
        Assert.Contains("Alice Tester", html)
        ' The current policy's dates change with the run day, so the pattern accepts any two
        ' non-space tokens in their place.
        Assert.Matches("Acme Current Gold \S+ \S+ POL-A Active ", PlainText(html))
        Assert.Matches("Beta Lapsed Silver 01/01/2010 01/01/2011 POL-B Expired ", PlainText(html))
        Assert.Contains("Test Hospital", html)
    End Sub

    <Fact>
    Public Sub ValidInsOnlyLeavesOutTheExpiredInsurance()
        Dim ptNo As String = PatientWithTwoInsurances("BOB TESTER")
        ' With ValidIns=Y the lapsed policy is expected to be left out.
        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=PATIENTINFO&ValidIns=Y&PT_NO=" & ptNo)
        Assert.Contains("Acme Current", html)
        Assert.DoesNotContain("Beta Lapsed", html)
    End Sub

    <Fact>
    Public Sub PatientInfoFromAnAppointmentPrintsTheBookingAndTheVisitPatientsInsurances()
        Dim ptNo As String = PatientWithTwoInsurances("CAROL TESTER")
        Dim serial As Long = NewNumber()
        ' The booking has its own name and address, while pt_no links it to the seeded patient.
        ' The page is expected to print the booking's details together with the linked patient's
        ' insurances.
        Sql("INSERT INTO appointment (apbk_slno, apbk_localhospitalcode, apbk_ptname, apbk_ptaddress, apbk_ptphone, apbk_ptmobile, sex, pt_no) " &
            "VALUES (@p0, 'TH', 'CAROL BOOKED', '2 Booking Lane', '111', '222', 'F', @p1)", serial, ptNo)
        ' AppLhCode TH matches apbk_localhospitalcode, and AppSerial matches apbk_slno.
        Dim html As String = GetPage("/EMR/PrintPreview.aspx?Page=PATIENTINFOFROM&AppSerial=" & serial & "&AppLhCode=TH")
        Assert.Contains("Carol Booked", html)
        Assert.Contains("2 Booking Lane", html)
        Assert.Contains("Test Hospital", html)
        Assert.Contains("Acme Current", html)
        Assert.Contains("Beta Lapsed", html)
    End Sub

    <Fact>
    Public Sub ARequestWithNoSignedInUserIsSentToTheSignInPage()
        ' Without a sign-in the page answers 302 Found, with a Location header that points at the
        ' login page and carries a ReturnUrl.
        Using response As HttpWebResponse = Send("/EMR/PrintPreview.aspx?Page=PATIENTINFO&PT_NO=X", signIn:=False)
            Assert.Equal(HttpStatusCode.Found, response.StatusCode)
            Assert.StartsWith("/Login.aspx?ReturnUrl=", response.Headers("Location"))
        End Using
    End Sub
End Class
