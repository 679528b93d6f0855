''' <summary>PRESCRIPTIONDET, CPOEMEDICINESOP, INVESTIGATIONDET, CERTIFICATEPRINT, their API forms, and their mail, PDF and WhatsApp paths.</summary>
Public Class ConsultationPrintTests
    ''' <summary>
    ''' A small PNG stored as the doctor's signature. The tests expect this exact Base64 text back
    ''' in the page's data URI, which shows the bytes come out unchanged.
    ''' </summary>
    Private Const Png As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNkYPhfDwAChwGA60e6kgAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Holds the keys of one seeded consultation. Query builds the PrintPreview path with the
    ''' patient, doctor, consultation key and certificate id, and tests append page-specific
    ''' parameters. Ip and Bill are not part of it and are added by hand where needed.
    ''' </summary>
    Private Class Visit
        Public Pt, Doc, Cert, Ip, Bill As String
        Public Opn As Integer
        Public Function Query(ByVal page As String) As String
            Return "/EMR/PrintPreview.aspx?Page=" & page & "&PT_NO=" & Pt & "&DoCode=" & Doc & "&OpnKey=" & Opn & "&CertID=" & Cert
        End Function
    End Class

    ''' <summary>A patient's consultation with two medicines (one in two dosage steps), two diagnoses, two allergies,
    ''' two investigations, a discharge investigation of an admission, a certificate and the doctor's signature.</summary>
    Private Shared Function NewVisit() As Visit
        ' The consultation key is the first four bytes of a new GUID read as an Int32 with the
        ' sign bit masked off, so it is never negative. For example, bytes reading as -5
        ' (FFFFFFFB) And 7FFFFFFF give 2147483643. The test at 526 uses -1 as a key that no seeded
        ' visit has.
        Dim v As New Visit With {.Pt = NewKey("PT"), .Doc = NewKey("DR"), .Cert = NewKey("C"), .Ip = NewKey("IP"), .Bill = NewKey("B"),
                                 .Opn = BitConverter.ToInt32(Guid.NewGuid().ToByteArray(), 0) And Integer.MaxValue}
        Dim ins As String = NewKey("I")
        ' Seeds hospital TH with its portal settings. ON CONFLICT DO NOTHING lets every test call
        ' NewVisit again once the row exists.
        Sql("INSERT INTO portalsettings VALUES ('TH', 'TESTUSER') ON CONFLICT DO NOTHING")
        Sql("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptd_dob) VALUES (@p0, 'DORA PATIENT', 'F', '1980-02-03')", v.Pt)
        ' The registration number is REG- followed by the doctor code, so each test can expect its
        ' own doctor's number.
        Sql("INSERT INTO doctor (do_code, docname, docqualification, docspeciality, docregno) VALUES (@p0, 'Eve Medic', 'MBBS', 'General Medicine', 'REG-' || @p0)", v.Doc)
        Sql("INSERT INTO doctorsignature VALUES (@p0, @p1)", v.Doc, Convert.FromBase64String(Png))
        Sql("INSERT INTO insurance (ins_slno, pt_no, insurancename, policynumber, insurancememberid) VALUES (@p0, @p1, 'Acme Health', 'POL-77', 'MEM-55')", ins, v.Pt)
        ' signauthorized Y goes with the signature image checked at 472; the test at 475 sets it
        ' to N and expects no image. The other-diagnosis, other-investigation and advice texts
        ' reappear in the diagnosis, investigation and prescription printouts.
        Sql("INSERT INTO opconsult (opnkey, visitslno, patientno, doctorcode, visitdate, visitdatetime, reviewdate, insuranceslno, otherdiagnosis, otherinvgst, otherprescriptionadvices, signauthorized) " &
            "VALUES (@p0, 'V1', @p1, @p2, '2024-03-04', '2024-03-04 10:30', '2024-03-18', @p3, 'Mild dehydration', 'Repeat CBC in a week', 'Drink plenty of water', 'Y')", v.Opn, v.Pt, v.Doc, ins)
        Sql("INSERT INTO opheightweight VALUES ('V1', @p0, @p1, 71.5, 172)", v.Pt, v.Doc)
        ' The appointment reuses the consultation key as its serial number and falls on the review
        ' date. Its token T17 is expected beside the review date (467) and must be gone once the
        ' review date is cleared (484).
        Sql("INSERT INTO appointment (apbk_slno, apbk_localhospitalcode, apbk_doctorcode, pt_no, apbk_date, apbk_tokenno) VALUES (@p0, 'TK', @p1, @p2, '2024-03-18', 'T17')", CLng(v.Opn), v.Doc, v.Pt)
        ' Item codes are the patient key plus 1 or 2 (and 3 at 491), so they are unique per visit.
        ' Item 2 has an empty frequency and multiplefreq true, so the printout fills its frequency
        ' from the dosage steps at 443.
        Sql("INSERT INTO opprescription (opnkey, itemslno, itemcode, medicinename, genericname, strength, dosage, uom, frequency, route, period, periodtypedesc, remarks, total_qty, erxrefno, multiplefreq) VALUES " &
            "(@p0, 1, @p1, 'Paracetamol 500', 'Paracetamol', '500mg', 1, 'Tablet', 'TDS', 'Oral', 5, 'Days', 'after food', 15, 'ERX-9', 'false'), " &
            "(@p0, 2, @p2, 'Amoxil', 'Amoxicillin', '250mg', 1, 'Capsule', '', 'Oral', 7, 'Days', NULL, 21, 'ERX-9', 'true')", CLng(v.Opn), v.Pt & "1", v.Pt & "2")
        ' Item 2 has two steps: BD for 3 days marked loading, then OD for 4 days, which together
        ' make the line's 7-day period. They print as BD 3 D (loading) OD 4 D, with Days shortened
        ' to D (462).
        Sql("INSERT INTO opmultidosage (opnkey, itemcode, vsnorder, dosage, period, stepno, frequency, periodtype, remarks) VALUES " &
            "(@p0, @p1, 2, 2, 3, 1, 'BD', 'Days', 'loading'), (@p0, @p1, 2, 1, 4, 2, 'OD', 'Days', NULL)", CLng(v.Opn), v.Pt & "2")
        ' The bill line for item 1 carries a billed name. With BmcSlno set to this bill, that name
        ' prints in brackets after the medicine (461).
        Sql("INSERT INTO pharmacybill VALUES (@p0, @p1, 'S1', 'Calpol 500')", v.Bill, v.Pt & "1")
        ' Seeds two diagnoses of this consultation: A09 is expected as the principal diagnosis and
        ' E86 as the secondary one (469).
        Sql("INSERT INTO diagnosis VALUES (@p0, @p1, @p2, 1, 1, 'A09', 'Gastroenteritis'), (@p3, @p1, @p2, 2, 0, 'E86', 'Dehydration')", NewKey("G"), v.Pt, v.Opn, NewKey("G"))
        Sql("INSERT INTO allergies VALUES (@p0, @p1, 'D', 'Penicillin', 'Penidure', NULL, NULL), (@p2, @p1, 'X', NULL, NULL, 'Food', 'Peanuts')", NewKey("A"), v.Pt, NewKey("A"))
        ' Two investigations belong to the consultation (type 1 laboratory, type 2 radiology) and
        ' one to the admission, with a NULL opnkey. Type=2 keeps only the radiology one, and
        ' Callfrom=IP prints only the admission's.
        Sql("INSERT INTO investigation (opnkey, ip_no, do_code, type, invgroup, description, cpt, qty, remarks) VALUES " &
            "(@p0, NULL, @p1, 1, 'Laboratory', 'complete blood count', 'CPT85025', 1, 'fasting'), (@p0, NULL, @p1, 2, 'Radiology', 'chest x-ray', 'CPT71046', 1, NULL), " &
            "(NULL, @p2, @p1, 1, 'Laboratory', 'serum creatinine', 'CPT82565', 1, NULL)", CLng(v.Opn), v.Doc, v.Ip)
        ' The admission time is expected as a day-first date followed by 09:15:00 AM (509).
        Sql("INSERT INTO ipadmission (ip_no, pt_no, ipd_date) VALUES (@p0, @p1, '2024-02-01 09:15')", v.Ip, v.Pt)
        ' The certificate body is HTML and is expected verbatim, tags included, in the raw page
        ' (519).
        Sql("INSERT INTO certificate VALUES (@p0, @p1, 'Fitness Certificate', '<p>Fit to resume work from 20/03/2024.</p>', 'Y', @p2)", v.Cert, v.Pt, v.Doc)
        Return v
    End Function

    <Fact>
    Public Sub PrescriptionPrintsTheMedicinesBilledItemDosageStepsDiagnosesAllergiesAndSignature()
        Dim v As Visit = NewVisit()
        ' ShowDiag, REG and BmcSlno switch on the diagnoses, the registration number and the
        ' billed name.
        Dim html As String = GetPage(v.Query("PRESCRIPTIONDET") & "&ShowDiag=Y&REG=Y&BmcSlno=" & v.Bill)
        Dim text As String = PlainText(html)
        ' Names come out title-cased from the stored capitals. Each medicine row reads: number,
        ' name, billed name, generic name, strength, dose, unit, frequency, route, period, remarks
        ' and quantity.
        Assert.Contains("1 Paracetamol 500 (Calpol 500) Paracetamol 500mg 1 Tablet TDS Oral 5 Days after food 15 ", text)
        Assert.Contains("2 Amoxil Amoxicillin 250mg 1 Capsule BD 3 D (loading) OD 4 D Oral 7 Days 21 ", text)
        Assert.Contains("Dora Patient", text)
        Assert.Contains("Eve Medic MBBS Reg No: REG-" & v.Doc, text)
        Assert.Contains("MEM-55", text)
        ' Height and weight are expected as 172 / 71.5, height first, although the seeded row
        ' lists weight before height.
        Assert.Contains("172 / 71.5", text)
        Assert.Contains("Review On 18/03/2024 Token T17", text)
        Assert.Contains("Drink plenty of water", text)
        Assert.Matches("Principal Diagnosis \W*A09 - Gastroenteritis Secondary Diagnosis E86 - Dehydration .*Other Diagnosis Mild dehydration", text)
        ' Either order of drug and brand is accepted for the penicillin allergy.
        Assert.Matches("1\. (Penidure \(Penicillin|Penicillin \(Penidure)\)", text)
        Assert.Contains("1. Food (Peanuts)", text)
        Assert.Contains("<img src='data:image/png;base64," & Png, html)
    End Sub

    <Fact>
    Public Sub CpoeMedicinesPrintsThePolicyNumberWhenNoMemberIdAndNoReviewOrSignatureWhenNoneGiven()
        Dim v As Visit = NewVisit()
        ' Without a member id, the policy number is printed instead. Clearing the review date and
        ' setting signauthorized to N removes the review line, the token and the signature image.
        Sql("UPDATE insurance SET insurancememberid = NULL WHERE pt_no = @p0", v.Pt)
        Sql("UPDATE opconsult SET reviewdate = NULL, signauthorized = 'N' WHERE opnkey = @p0", CLng(v.Opn))
        Dim html As String = GetPage(v.Query("CPOEMEDICINESOP"))
        Assert.Contains("1 Paracetamol 500 Paracetamol 500mg", PlainText(html))
        Assert.Contains("POL-77", html)
        Assert.DoesNotContain("Review On", html)
        Assert.DoesNotContain("T17", html)
        Assert.DoesNotContain("data:image", html)
    End Sub

    <Fact>
    Public Sub InvestigationPrintsTheGroupedInvestigationsDiagnosesAndPrescription()
        Dim v As Visit = NewVisit()
        ' A third line with no period, remarks or quantity, to show how a short line prints after
        ' item 2's dosage steps (499).
        Sql("INSERT INTO opprescription (opnkey, itemslno, itemcode, medicinename, genericname, strength, dosage, uom, frequency, route, multiplefreq) VALUES " &
            "(@p0, 3, @p1, 'ORS', 'Oral salts', '21g', 1, 'Sachet', 'OD', 'Oral', 'false')", CLng(v.Opn), v.Pt & "3")
        Dim text As String = PlainText(GetPage(v.Query("INVESTIGATIONDET") & "&Type=All&IncludeDiag=true&IncludePresc=true"))
        ' Investigations are grouped under their invgroup heading, numbered across groups,
        ' title-cased, and followed by code, quantity and remarks.
        Assert.Contains("Laboratory 1 Complete Blood Count CPT85025 1 fasting Radiology 2 Chest X-Ray CPT71046 1 ", text)
        Assert.Contains("Repeat CBC in a week", text)
        Assert.Contains("Acme Health", text)
        Assert.Contains("A09 - Gastroenteritis", text)
        Assert.Contains("Amoxicillin", text)
        Assert.Contains("BD 3 D (loading) OD 4 D Oral 7 Days 21 3 Ors (Oral Salts) 21g 1 Sachet OD Oral Drink plenty of water", text)
    End Sub

    <Fact>
    Public Sub InvestigationKeepsTheAskedTypesAndPrintsAnAdmissionsDischargeInvestigations()
        Dim v As Visit = NewVisit()
        ' Type=2 keeps only the type 2 investigations of the consultation.
        Dim text As String = PlainText(GetPage(v.Query("INVESTIGATIONDET") & "&Type=2&IncludeDiag=false&IncludePresc=false"))
        Assert.Contains("Chest X-Ray", text)
        Assert.DoesNotContain("Complete Blood Count", text)
        ' Callfrom=IP with IPNo prints the admission's investigation and admit date, and none of
        ' the consultation's investigations.
        text = PlainText(GetPage(v.Query("INVESTIGATIONDET") & "&Callfrom=IP&IPNo=" & v.Ip & "&Type=All&IncludeDiag=false&IncludePresc=false"))
        Assert.Contains("Admit Date 01/02/2024 09:15:00 AM", text)
        Assert.Contains("1 Serum Creatinine CPT82565 1", text)
        Assert.DoesNotContain("Chest X-Ray", text)
    End Sub

    <Fact>
    Public Sub CertificatePrintsTheCertificateWithRegistrationAndSignature()
        Dim v As Visit = NewVisit()
        Dim html As String = GetPage(v.Query("CERTIFICATEPRINT"))
        Assert.Contains("Fitness Certificate", html)
        Assert.Contains("<p>Fit to resume work from 20/03/2024.</p>", html)
        Assert.Contains("Reg No: REG-" & v.Doc, html)
        Assert.Contains("Dora Patient", html)
        Assert.Contains("base64," & Png, html)
        ' Even with an empty DoCode, the certificate body still prints.
        Assert.Contains("<p>Fit to resume work from 20/03/2024.</p>", GetPage(v.Query("CERTIFICATEPRINT").Replace("&DoCode=" & v.Doc, "&DoCode=")))
    End Sub

    <Fact>
    Public Sub AMissingConsultationOrCertificatePrintsNothing()
        Dim v As Visit = NewVisit()
        ' Keys that match no seeded row: -1, since seeded consultation keys are never negative,
        ' and NONE for the certificate.
        v.Opn = -1
        v.Cert = "NONE"
        For Each page As String In {"PRESCRIPTIONDET", "INVESTIGATIONDET&Type=All&IncludeDiag=false&IncludePresc=false", "CERTIFICATEPRINT"}
            Using response As Net.HttpWebResponse = Send(v.Query(page)), reader As New IO.StreamReader(response.GetResponseStream())
                ' Each page still answers 200 OK, only without the patient's data.
                Assert.Equal(Net.HttpStatusCode.OK, response.StatusCode)
                Assert.DoesNotContain("Dora Patient", reader.ReadToEnd())
            End Using
        Next
    End Sub


    <Fact>
    Public Sub ApiFormsPrintOnlyWithTheSessionHashOfTheirHospitalAndAHospitalWithPortalSettings()
        ' The API variants authenticate by a Session hash rather than a sign-in. For each form,
        ' the hash of patient, record key and hospital TH is accepted, and a hash over a different
        ' record key is refused. The right hash sent with another hospital that has portal
        ' settings is also refused, so the hospital code is part of the check. A hospital with no
        ' portal settings row prints no form, even with a hash made for it.
        Dim v As Visit = NewVisit(), other As String = NewKey("H"), none As String = NewKey("H")
        Sql("INSERT INTO portalsettings (mh_code, psc_defportaluscode) VALUES (@p0, 'TESTUSER')", other)
        ' Each entry holds the page name with its extra parameters, the record key that goes into
        ' the hash (the consultation key, or the certificate id), and a phrase that only the
        ' printed form contains.
        For Each api As String() In New String()() {New String() {"APIPRESCRIPTIONDET", v.Opn.ToString(), "Paracetamol"}, New String() {"INVESTIGATIONDETAPI&Type=All&IncludeDiag=false&IncludePresc=false", v.Opn.ToString(), "Chest X-Ray"}, New String() {"CERTIFICATEPRINTAPI", v.Cert, "Fit to resume work"}}
            Dim path As String = v.Query(api(0)) & "&HoCode=TH&Session="
            Assert.Contains(api(2), GetPage(path & ApiSession(v.Pt & api(1) & "TH"), signIn:=False))
            Assert.StartsWith("Authentication failed", GetPage(path & ApiSession(v.Pt & "x" & "TH"), signIn:=False))
            Assert.StartsWith("Authentication failed", GetPage(path.Replace("HoCode=TH", "HoCode=" & other) & ApiSession(v.Pt & api(1) & "TH"), signIn:=False))
            Assert.DoesNotContain(api(2), GetPage(path.Replace("HoCode=TH", "HoCode=" & none) & ApiSession(v.Pt & api(1) & none), signIn:=False))
        Next
    End Sub

    <Fact>
    Public Sub WhatsappSendsTheGatewayTheEncryptedApiLinkThatPrintsTheSlip()
        Dim v As Visit = NewVisit()
        ' Points the PatientApp gateway's send URL at a local listener and its host address at the
        ' test site, and updates the row if it already exists.
        Sql("INSERT INTO mobappsettings VALUES ('PatientApp', @p0, 'http://127.0.0.1:8203/send') ON CONFLICT (msc_appname) DO UPDATE SET msc_hostipaddress = @p0, msc_chatbotsendurl = 'http://127.0.0.1:8203/send'", BaseUrl)
        Dim urls As New List(Of String)
        ' A listener stands in for the gateway: the task answers three requests with the success
        ' text and records each query string. gateway.Wait asserts that all three arrived within
        ' ten seconds, and urls is read only after that wait.
        Using listener As New Net.HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:8203/")
            listener.Start()
            Dim gateway As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub()
                                               For i As Integer = 1 To 3
                                                   Dim context As Net.HttpListenerContext = listener.GetContext()
                                                   urls.Add(context.Request.Url.Query)
                                                   Dim answer As Byte() = Text.Encoding.UTF8.GetBytes("Message Sent Successfully")
                                                   context.Response.OutputStream.Write(answer, 0, answer.Length)
                                                   context.Response.Close()
                                               Next
                                           End Sub)
            For Each page As String In {"PRESCRIPTIONDET", "INVESTIGATIONDET&Type=All&IncludeDiag=false&IncludePresc=false", "CERTIFICATEPRINT"}
                GetPage(v.Query(page) & "&Whatsapp=5550123")
            Next
            Assert.True(gateway.Wait(10000))
        End Using
        ' EncryptKey is read from the web project's web.config, three folders above the test
        ' binaries, so the link can be decrypted with the page's own key.
        Dim key As String = Xml.Linq.XDocument.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../web/web.config")).Descendants("add").First(Function(e) CStr(e.Attribute("key")) = "EncryptKey").Attribute("value").Value
        For Each item As String() In New String()() {New String() {"OPPRESC", "APIPRESCRIPTIONDET", "Paracetamol"}, New String() {"OPINVGST", "INVESTIGATIONDETAPI", "Chest X-Ray"}, New String() {"CERT", "CERTIFICATEPRINTAPI", "Fit to resume work"}}
            ' Each message is told apart by the Module value at the end of its query.
            Dim query As Collections.Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(urls.Single(Function(u) u.EndsWith("&Module=" & item(0))))
            Assert.Equal("5550123", query("Mobileno"))
            Assert.Equal(v.Pt, query("ptno"))
            ' The link travels encrypted, so the page path must not appear in clear text.
            Assert.DoesNotContain("PrintPreview", query("sUrlpath"))
            Dim link As String = Decrypt(query("sUrlpath"), key)
            Assert.StartsWith(BaseUrl & "/EMR/PrintPreview.aspx?Page=" & item(1) & "&", link)
            ' The decrypted absolute link, cut back to a path, must print the form without signing
            ' in.
            Assert.Contains(item(2), GetPage(link.Substring(BaseUrl.Length), signIn:=False))
        Next
    End Sub

    ''' <summary>Reads back the link the page encrypted (AES-CBC, SHA-256 of the key, IV in front, URL-safe Base64).</summary>
    Private Shared Function Decrypt(ByVal data As String, ByVal key As String) As String
        ' Undoes URL-safe Base64 and restores the padding: a length of 22 gives (4 - 2) Mod 4 = 2
        ' equals signs, and 24 gives (4 - 0) Mod 4 = 0. The key is the SHA-256 of the UTF-8 text,
        ' 32 bytes and so AES-256. The first 16 bytes are the IV and the rest is ciphertext,
        ' decrypted with the Aes defaults of CBC and PKCS7 padding.
        Dim b64 As String = data.Replace("-"c, "+"c).Replace("_"c, "/"c)
        Dim bytes As Byte() = Convert.FromBase64String(b64.PadRight(b64.Length + (4 - b64.Length Mod 4) Mod 4, "="c))
        Using aes As Security.Cryptography.Aes = Security.Cryptography.Aes.Create(), sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
            aes.Key = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(key))
            aes.IV = bytes.Take(16).ToArray()
            Return Text.Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(bytes, 16, bytes.Length - 16))
        End Using
    End Function

    ''' <summary>Runs send while an SMTP listener on web.config's 127.0.0.1:2525 takes the given number of mails; their text.</summary>
    Private Shared Function ReceiveMails(ByVal count As Integer, ByVal send As Action) As List(Of String)
        Dim mails As New List(Of String)
        ' Port 2525 on loopback must be free when this runs.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 2525)
        listener.Start()
        Try
            ' Accepts connections until count mails are recorded. Each connection greets with 220,
            ' answers every other command with 250 and records it in one buffer per connection. A
            ' recorded mail therefore holds its envelope lines, such as RCPT TO, as well as the
            ' headers and body sent after DATA, up to the lone dot.
            Dim server As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub()
                                              While mails.Count < count
                                                  Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient(), reader As New IO.StreamReader(client.GetStream()), writer As New IO.StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                                                      writer.WriteLine("220 test")
                                                      Dim mail As New Text.StringBuilder, inData As Boolean = False
                                                      Do
                                                          Dim line As String = reader.ReadLine()
                                                          If line Is Nothing Then Exit Do
                                                          If inData AndAlso line = "." Then
                                                              inData = False
                                                              mails.Add(mail.ToString())
                                                              writer.WriteLine("250 ok")
                                                          ElseIf inData Then
                                                              mail.AppendLine(line)
                                                          ElseIf line.ToUpper().StartsWith("DATA") Then
                                                              inData = True
                                                              writer.WriteLine("354 go on")
                                                          ElseIf line.ToUpper().StartsWith("QUIT") Then
                                                              writer.WriteLine("221 bye")
                                                              Exit Do
                                                          Else
                                                              mail.AppendLine(line)
                                                              writer.WriteLine("250 ok")
                                                          End If
                                                      Loop
                                                  End Using
                                              End While
                                          End Sub)
            ' send runs on the caller's thread while the task serves mail; the wait fails the test
            ' after ten seconds.
            send()
            Assert.True(server.Wait(10000))
        Finally
            ' Stopping the listener in Finally frees the port even when an assertion fails.
            listener.Stop()
        End Try
        Return mails
    End Function

    <Fact>
    Public Sub MailSendsEachPrintoutWithItsPdfToEveryAddressAndRefusesABadAddress()
        Dim v As Visit = NewVisit()
        ' Five mails are expected: the prescription to the patient and the pharmacy, the
        ' investigation to the lab, the certificate to the patient, and the admission's
        ' investigation to the ward.
        Dim mails As List(Of String) = ReceiveMails(5, Sub()
                                                           Assert.StartsWith("PRESCEMAILSENT", GetPage(v.Query("PRESCRIPTIONDET") & "&Email=Y&PatMailID=dora@example.com&PharmacyMailID=shop@example.com"))
                                                           Assert.StartsWith("INVGSTEMAILSENT", GetPage(v.Query("INVESTIGATIONDET") & "&Type=All&IncludeDiag=false&IncludePresc=false&Email=Y&LabMailID=lab@example.com"))
                                                           Assert.StartsWith("CERTEMAILSENT", GetPage(v.Query("CERTIFICATEPRINT") & "&Email=Y&PatMailID=dora@example.com"))
                                                           Assert.StartsWith("INVGSTEMAILSENT", GetPage(v.Query("INVESTIGATIONDET") & "&Callfrom=IP&IPNo=" & v.Ip & "&Type=All&IncludeDiag=false&IncludePresc=false&Email=Y&LabMailID=ward@example.com"))
                                                       End Sub)
        ' The subject of the admission's investigation ends right after the patient key and the
        ' underscore.
        Assert.Matches("Subject: Investigation_Patient ID  : " & v.Pt & "_\r?\n", mails.Single(Function(m) m.Contains("RCPT TO:<ward@example.com>")))
        For Each expected As String() In New String()() {New String() {"dora@example.com", "Prescription_"}, New String() {"shop@example.com", "Prescription_"}, New String() {"lab@example.com", "Investigation_"}, New String() {"dora@example.com", "Certificate_"}}
            ' Each mail is matched by recipient and subject prefix and then removed, so one mail
            ' cannot satisfy two expectations.
            Dim mail As String = mails.First(Function(m) m.Contains("RCPT TO:<" & expected(0) & ">") AndAlso m.Contains("Subject: " & expected(1) & "Patient ID  : " & v.Pt))
            ' Each attachment is named after the subject prefix and the patient key, with a .pdf
            ' extension.
            Assert.Contains("filename=" & expected(1) & v.Pt & ".pdf", mail)
            Assert.Contains("JVBERi0xLjQ", mail)
            mails.Remove(mail)
        Next
        ' A malformed address is refused with these answer codes; these calls run with no SMTP
        ' listener.
        Assert.StartsWith("PRESCINVAILDEMAILID", GetPage(v.Query("PRESCRIPTIONDET") & "&Email=Y&PatMailID=not-an-address"))
        Assert.StartsWith("CERTINVAILDEMAILID", GetPage(v.Query("CERTIFICATEPRINT") & "&Email=Y&PatMailID=not-an-address"))
    End Sub

    <Fact>
    Public Sub PrintPdfAnswersThePrescriptionAndCertificateAsPdf()
        Dim v As Visit = NewVisit()
        For Each item As String() In New String()() {New String() {"PRESCRIPTIONDET", "Paracetamol"}, New String() {"CERTIFICATEPRINT", "Fit to resume work"}}
            ' PrintPDF=Y answers the form as a PDF. The body is read as code page 1252, the
            ' encoding the PDF stub writes, so the stub's uncompressed text shows as plain
            ' characters.
            Using response As Net.HttpWebResponse = Send(v.Query(item(0)) & "&PrintPDF=Y"), reader As New IO.StreamReader(response.GetResponseStream(), Text.Encoding.GetEncoding(1252))
                Assert.Equal("application/pdf", response.ContentType)
                Dim pdf As String = reader.ReadToEnd()
                Assert.StartsWith("%PDF-1.4", pdf)
                Assert.Contains(item(1), pdf)
            End Using
        Next
    End Sub
End Class
