Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Globalization
Imports Datamate.Mediware.CAS.Domain
Imports DatamateFx40.Mediware.CAS.Core
Imports DatamateFx40.Mediware.CAS.Domain
Imports Datamate.Mediware.PdfGenerator
Imports SautinSoft
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page_Load does all its work in two passes over the Page query value. The first Select
    ''' decides how the caller is admitted: the four API page names check a token and build the
    ''' session from portal settings, and every other name goes through objFX.CheckSession. The
    ''' second Select then picks the loader that fills the preview. API callers that pass the first
    ''' Select fall through to the second one, because Exit Sub is reached only when admission
    ''' fails.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Everything runs only on the first request; a postback skips both the session set-up and
        ' the loaders.
        If (Not IsPostBack) Then

            ' One GenFunction instance is used for token hashing, logging, the session check, link
            ' encryption and the outbound send.
            Dim objFX As New GenFunction
            ' Page must be present: Request returns Nothing for a missing key, and calling ToUpper
            ' on Nothing throws before any branch runs.
            Select Case Request("Page").ToUpper()
                Case "APIPRESCRIPTIONDET"
                    If objFX.GetHMACSHA256(Request("PT_NO").ToString() + Request("OpnKey").ToString() + Request("HoCode"), "ElAPISession", True) = Request("Session").ToString() Then
                        Dim objPortalUserBLL = New PortalUserBLL()
                        Dim dtUserDet As DataTable
                        ' The HoCode parameter selects the portal settings row whose default
                        ' portal user becomes the session identity for this unauthenticated API
                        ' caller.
                        dtUserDet = objPortalUserBLL.GetPortalSettings(Request("HoCode"))

                        If Not IsNothing(dtUserDet) AndAlso dtUserDet.Rows.Count > 0 Then
                            Session("HoCode") = Request("HoCode")
                            ' Only the first row is used. Appending "" turns the cell into a
                            ' String, so a DBNull cell becomes an empty string rather than an
                            ' error.
                            Session("UserName") = dtUserDet.Rows(0).Item("USC_NAME") & ""
                            Session("UserCode") = dtUserDet.Rows(0).Item("PSC_DEFPORTALUSCODE") & ""

                        Else
                            ' GetCurrentMethod().Name puts "Page_Load" in the log line, next to
                            ' the page name, to identify the source.
                            objFX.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + ", APIPRESCRIPTIONDET: Portal User is not configured in portal settings")
                            ' This leaves only Page_Load, so the page markup still renders, but no
                            ' loader has filled it.
                            Exit Sub
                        End If

                    Else
                        ' Response.Write output is emitted ahead of the page markup. The page
                        ' still renders after Exit Sub returns, so the text appears above an empty
                        ' preview.
                        Response.Write("Authentication failed")
                        objFX.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + ", APIPRESCRIPTIONDET: Authentication failed. Invalid Session ")
                        Exit Sub
                    End If
                Case "INVESTIGATIONDETAPI"
                    If objFX.GetHMACSHA256(Request("PT_NO").ToString() + Request("OpnKey").ToString() + Request("HoCode"), "ElAPISession", True) = Request("Session").ToString() Then

                        Dim objPortalUserBLL = New PortalUserBLL()
                        Dim dtUserDet As DataTable
                        dtUserDet = objPortalUserBLL.GetPortalSettings(Request("HoCode"))

                        If Not IsNothing(dtUserDet) AndAlso dtUserDet.Rows.Count > 0 Then
                            Session("HoCode") = Request("HoCode")
                            Session("UserName") = dtUserDet.Rows(0).Item("USC_NAME") & ""
                            Session("UserCode") = dtUserDet.Rows(0).Item("PSC_DEFPORTALUSCODE") & ""

                        Else
                            objFX.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + ", INVESTIGATIONDETAPI: Portal User is not configured in portal settings")
                            Exit Sub
                        End If
                    Else
                        Response.Write("Authentication failed")
                        objFX.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + ", INVESTIGATIONDETAPI: Authentication failed. Invalid Session ")
                        Exit Sub
                    End If
                Case "CERTIFICATEPRINTAPI"
                    If objFX.GetHMACSHA256(Request("PT_NO").ToString() + Request("CertID").ToString() + Request("HoCode"), "ElAPISession", True) = Request("Session").ToString() Then
                        Dim objPortalUserBLL = New PortalUserBLL()
                        Dim dtUserDet As DataTable
                        dtUserDet = objPortalUserBLL.GetPortalSettings(Request("HoCode"))

                        If Not IsNothing(dtUserDet) AndAlso dtUserDet.Rows.Count > 0 Then
                            Session("HoCode") = Request("HoCode")
                            Session("UserName") = dtUserDet.Rows(0).Item("USC_NAME") & ""
                            Session("UserCode") = dtUserDet.Rows(0).Item("PSC_DEFPORTALUSCODE") & ""

                        Else
                            objFX.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + ", CERTIFICATEPRINTAPI: Portal User is not configured in portal settings")
                            Exit Sub
                        End If
                    Else
                        Response.Write("Authentication failed")
                        objFX.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + ", CERTIFICATEPRINTAPI: Authentication failed. Invalid Session ")
                        Exit Sub
                    End If

                Case "LABPRINTPREVIEW"
                    ' The lab token covers only PT_NO and HoCode. Unlike the other API cases, a
                    ' mismatch writes nothing and logs nothing. The page renders empty, because
                    ' the second Select has no LABPRINTPREVIEW case.
                    If objFX.GetHMACSHA256(Request("PT_NO").ToString() + Request("HoCode"), "ElAPISession", True) = Request("Session").ToString() Then
                        Dim objPortalUserBLL = New PortalUserBLL()
                        Dim dtUserDet As DataTable
                        dtUserDet = objPortalUserBLL.GetPortalSettings(Request("HoCode"))

                        If Not IsNothing(dtUserDet) AndAlso dtUserDet.Rows.Count > 0 Then
                            Session("HoCode") = Request("HoCode")
                            Session("UserName") = dtUserDet.Rows(0).Item("USC_NAME") & ""
                            Session("UserCode") = dtUserDet.Rows(0).Item("PSC_DEFPORTALUSCODE") & ""

                        Else
                            objFX.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + ", LABPrintPreview: Portal User is not configured in portal settings")
                            Exit Sub
                        End If

                        ' The lab result is loaded here inside the admission branch, since the
                        ' second Select has no case for this page name.
                        divPeriod.Visible = False
                        LoadLabResultPrint()
                    End If
                Case Else
                    ' Every non-API Page value, including names the second Select does not handle,
                    ' passes through CheckSession before any loading.
                    objFX.CheckSession()
            End Select

            ' API page names share branches with their internal counterparts, so both paths render
            ' the same content once the session is set.
            Select Case Request("Page").ToUpper()
                Case "PATIENTINFO"
                    divPeriod.Visible = False
                    LoadPatientDetails()
                Case "PATIENTINFOFROM"
                    divPeriod.Visible = False
                    LoadPatientDetails()
                Case "PRESCRIPTIONDET", "APIPRESCRIPTIONDET"
                    divPeriod.Visible = False
                    LoadPrescriptionDetails(Request("PrescRegLang"))
                    ' Len of Nothing is 0, so when no Whatsapp number is supplied the send is
                    ' skipped and only the preview is shown.
                    If Len(Request("Whatsapp")) > 0 Then
                        Dim sPresDet As String = ""
                        Dim sSendWhatsapp As String = ""
                        Dim sUrl As String = ""
                        Dim sApiurl As String = ""
                        Dim sMessage As String = ""

                        Dim objPortalUserBLL = New PortalUserBLL()
                        Dim dtUserDet As DataTable
                        ' The PatientApp mobile settings supply the public host used in the link
                        ' and the gateway URL. Only the first row is read.
                        dtUserDet = objPortalUserBLL.GetMobAppSettings("PatientApp")

                        If dtUserDet.Rows.Count > 0 Then
                            sApiurl = dtUserDet.Rows(0).Item("MSC_HOSTIPADDRESS").ToString()
                            sUrl = dtUserDet.Rows(0).Item("msc_chatbotSendURL").ToString()
                        Else
                            ' With no settings row the send is skipped silently; the prescription
                            ' has already been loaded above.
                            Exit Sub
                        End If

                        ' The link points back to this page as APIPRESCRIPTIONDET. The recipient
                        ' therefore comes in through the token branch instead of CheckSession.
                        ' Query values are concatenated as received.
                        sPresDet = sApiurl & "/EMR/PrintPreview.aspx?Page=APIPRESCRIPTIONDET&PT_NO=" + Request("PT_NO") + "&OpnKey=" + Request("OpnKey") + "&DoCode=" + Request("DoCode") + "&Type=" + Request("Type") + "&IncludeDiag=" + Request("IncludeDiag") + "&Popup=Y&IncludePresc=" + Request("IncludePresc") + "&From=WE&HoCode=" + Session("HoCode")
                        sPresDet = sPresDet + "&Session=" + objFX.GetHMACSHA256(Request("PT_NO").ToString() + Request("OpnKey").ToString() + Session("HoCode"), "ElAPISession", True)
                        ' The whole self-link is passed through GetEncriptData with mode "A" and
                        ' travels as sUrlpath. Module OPPRESC tags the message as an outpatient
                        ' prescription for the gateway.
                        sSendWhatsapp = sUrl + "?AuthId=YOUR_AUTH_ID" + "&Mobileno=" + Request("Whatsapp") + "&receivername=" + Request("PT_NO") + "&HoCode=" + Session("HoCode") + "&ptno=" & Request("PT_NO") + "&sUrlpath=" & objFX.GetEncriptData(sPresDet, "A") & "&API=Y&Module=OPPRESC"

                        ' Only a true return combined with the exact reply text "Message Sent
                        ' Successfully" counts as success. Both other outcomes show the same
                        ' alert.
                        If objFX.SendRequest(sSendWhatsapp, "", "GET", sMessage) = True Then
                            If sMessage = "Message Sent Successfully" Then
                            Else
                                ' Both failure paths register under the same key; only one of them
                                ' can run per request.
                                ClientScript.RegisterStartupScript(Me.GetType(), "WhatsappSendFailed", "alert('The prescription could not be sent via WhatsApp.');", True)
                            End If
                        Else
                            ClientScript.RegisterStartupScript(Me.GetType(), "WhatsappSendFailed", "alert('The prescription could not be sent via WhatsApp.');", True)
                        End If

                    End If

                Case "PATIENTFILE"
                    ' Here divPeriod is hidden after loading rather than before; the order has no
                    ' effect because rendering happens later.
                    LoadPatientFile()
                    divPeriod.Visible = False
                Case "INVESTIGATIONDET", "INVESTIGATIONDETAPI"
                    divPeriod.Visible = False
                    LoadInvestigationDetails()
                    If Len(Request("Whatsapp")) > 0 Then
                        Dim sInvestigationDet As String = ""
                        Dim sSendWhatsapp As String = ""
                        Dim sUrl As String = ""
                        Dim sApiurl As String = ""
                        Dim sMessage As String = ""

                        Dim objPortalUserBLL = New PortalUserBLL()
                        Dim dtUserDet As DataTable
                        dtUserDet = objPortalUserBLL.GetMobAppSettings("PatientApp")

                        If dtUserDet.Rows.Count > 0 Then
                            sApiurl = dtUserDet.Rows(0).Item("MSC_HOSTIPADDRESS").ToString()
                            sUrl = dtUserDet.Rows(0).Item("msc_chatbotSendURL").ToString()
                        Else
                            Exit Sub
                        End If

                        ' This builds the same self-link as the prescription case, but with Page
                        ' INVESTIGATIONDETAPI so the recipient lands on the investigation branch.
                        sInvestigationDet = sApiurl & "/EMR/PrintPreview.aspx?Page=INVESTIGATIONDETAPI&PT_NO=" + Request("PT_NO") + "&OpnKey=" + Request("OpnKey") + "&DoCode=" + Request("DoCode") + "&Type=" + Request("Type") + "&IncludeDiag=" + Request("IncludeDiag") + "&Popup=Y&IncludePresc=" + Request("IncludePresc") + "&From=WE&HoCode=" + Session("HoCode")
                        sInvestigationDet = sInvestigationDet + "&Session=" + objFX.GetHMACSHA256(Request("PT_NO").ToString() + Request("OpnKey").ToString() + Session("HoCode"), "ElAPISession", True)
                        ' Module OPINVGST marks the message as an investigation report.
                        sSendWhatsapp = sUrl + "?AuthId=YOUR_AUTH_ID" + "&Mobileno=" + Request("Whatsapp") + "&receivername=" + Request("PT_NO") + "&HoCode=" + Session("HoCode") + "&ptno=" & Request("PT_NO") + "&sUrlpath=" & objFX.GetEncriptData(sInvestigationDet, "A") & "&API=Y&Module=OPINVGST"

                        ' The send result is not shown to the user in this branch; neither success
                        ' nor failure changes the page.
                        If objFX.SendRequest(sSendWhatsapp, "", "GET", sMessage) = True Then
                            If sMessage = "Message Sent Successfully" Then
                            End If

                        End If

                    End If
                Case "CERTIFICATEPRINT", "CERTIFICATEPRINTAPI"
                    divPeriod.Visible = False
                    LoadCertificate()
                    If Len(Request("Whatsapp")) > 0 Then
                        Dim sCert As String = ""
                        Dim sSendWhatsapp As String = ""
                        Dim sUrl As String = ""
                        Dim sApiurl As String = ""
                        Dim sMessage As String = ""

                        Dim objPortalUserBLL = New PortalUserBLL()
                        Dim dtUserDet As DataTable
                        dtUserDet = objPortalUserBLL.GetMobAppSettings("PatientApp")

                        If dtUserDet.Rows.Count > 0 Then
                            sApiurl = dtUserDet.Rows(0).Item("MSC_HOSTIPADDRESS").ToString()
                            sUrl = dtUserDet.Rows(0).Item("msc_chatbotSendURL").ToString()
                        Else
                            Exit Sub
                        End If

                        ' The certificate link carries CertID and omits OpnKey and the diagnosis
                        ' and prescription flags.
                        sCert = sApiurl & "/EMR/PrintPreview.aspx?Page=CERTIFICATEPRINTAPI&CertID=" + Request("CertID") + "&PT_NO=" + Request("PT_NO") + "&DoCode=" + Request("DoCode") + "&Type=" + Request("Type") + "&Popup=Y&From=WE&HoCode=" + Session("HoCode")
                        sCert = sCert + "&Session=" + objFX.GetHMACSHA256(Request("PT_NO").ToString() + Request("CertID").ToString() + Session("HoCode"), "ElAPISession", True)
                        ' Module CERT marks the message as a certificate. As with investigations,
                        ' the outcome is not surfaced.
                        sSendWhatsapp = sUrl + "?AuthId=YOUR_AUTH_ID" + "&Mobileno=" + Request("Whatsapp") + "&receivername=" + Request("PT_NO") + "&HoCode=" + Session("HoCode") + "&ptno=" & Request("PT_NO") + "&sUrlpath=" & objFX.GetEncriptData(sCert, "A") & "&API=Y&Module=CERT"

                        If objFX.SendRequest(sSendWhatsapp, "", "GET", sMessage) = True Then
                            If sMessage = "Message Sent Successfully" Then
                            End If

                        End If

                    End If
                Case "IMMUNIZATIONDET"
                    divPeriod.Visible = False
                    LoadImmunizationDetails()
                Case "LAB"
                    divPeriod.Visible = False
                    LoadLabResultPrint()
                Case "IPINVESTIGATIONDETAILS"
                    ' The period header is shown as a single day: the label reads "on", the "to"
                    ' label is hidden, and the from label gets the current date.
                    divPeriod.Visible = True
                    lblInvestOn.InnerText = "on"
                    lblInvgstTo.Visible = False
                    ' With the invariant culture the "/" in the format stays a literal slash,
                    ' whatever the thread culture. Day and month always take two digits.
                    lblFrom.InnerHtml = Date.Today.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    LoadIPInvestigations()
                Case "IPPRESCRIPTIONS"
                    divPeriod.Visible = True
                    lblInvestOn.InnerText = "on"
                    lblInvgstTo.Visible = False
                    lblFrom.InnerHtml = Date.Today.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    ' Prescriptions use the same loader and the same one-day header as IP
                    ' investigations.
                    LoadIPInvestigations()
                Case "PREDISCHARGESUMMARY"
                    divPeriod.Visible = False
                    ' The print image is hidden for this summary, so the page offers no print
                    ' button of its own.
                    imgPrint.Visible = False
                    LoadPreDischargeSummary()
                Case "RADIOLOGY"
                    divPeriod.Visible = False
                    ' The comparison is exact and case-sensitive; any other RadFormat value, or
                    ' none, falls to the default radiology layout.
                    If Request("RadFormat") = "FormatI" Then
                        LoadRadiologyPrintFormatI()
                    Else
                        LoadRadiologyPrint()
                    End If
                Case "DISCHARGEPRESCRIPTION"
                    divPeriod.Visible = True
                    lblInvestOn.InnerText = "on"
                    lblInvgstTo.Visible = False
                    lblFrom.InnerHtml = Date.Today.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    LoadDischargePrescription()
                Case "WOUNDCERTIFICATE"
                    imgPrint.Visible = False
                    ' Request lookups ignore key case, so "pt_no" reads the same value as "PT_NO"
                    ' above.
                    AccidentCumWoundCertificatePrint(Request("pt_no"), Request("VisitNo"), Request("DoCode"), Request("OPIP"))
                Case "POLICEINTIMATION"
                    ' divPeriod is not touched here, so it keeps the visibility set in the markup.
                    ' The same holds for the spectacle, radiology order and eye summary cases.
                    PoliceIntimationForm(Request("pt_no"), Request("VisitNo"), Request("DoCode"))
                Case "INFERTILITY"
                    divPeriod.Visible = False
                    Infertilityprint(Request("pt_no"), Request("VisitNo"), Request("DoCode"), Request("From"), Request("opnkey"))
                Case "GYNECOLOGYPREVIEW"
                    divPeriod.Visible = False
                    GynecologyPrint(Request("pt_no"), Request("VisitNo"), Request("DoCode"), Request("From"), Request("opnkey"))
                Case "SURGERYREQUESTDETAILS"
                    divPeriod.Visible = False
                    SurgeryRequestPrint()
                Case "SPECTACLEPRESCRIPTION"
                    ' The patient, visit, doctor and OP/IP values are passed straight from the
                    ' query string to the print builder.
                    Spectacleprescription(Request("pt_no"), Request("VisitNo"), Request("DoCode"), Request("OPIP"))

                Case "SPECTACLEPRESCRIPTIONOLD"
                    SpectacleprescriptionOld(Request("pt_no"), Request("VisitNo"), Request("DoCode"), Request("OPIP"))

                Case "DSPATIENTFILE"
                    LoadDSPatientFile()
                    divPeriod.Visible = False
                Case "RADIOLOGYORDER"
                    ' No parameters are passed here; this builder reads whatever it needs itself.
                    GraphicalRadOrder()
                Case "PHYSIOTHERAPYPREVIEW"
                    divPeriod.Visible = False
                    LoadPhysioTherapyResultPreview()
                Case "PHYSIOTHERAPYPREVRESULTS"
                    divPeriod.Visible = False
                    LoadPhysioTherapyPreviousResult()
                Case "EYEEXAMSUMMARY"
                    ' Both eye summary loaders are called with an empty string argument.
                    LoadEyeExaminationSummary("")
                Case "EYEEXAMINSUMMARY"
                    LoadEyeExaminSummary("")
                Case "PHYSIOTHERAPYREQPREVIEW"
                    divPeriod.Visible = False
                    LoadPhysioTherapyRequest()
                Case "NURSEASSESSMENTSUMMARY"
                    divPeriod.Visible = False
                    LoadAssessmentSummary()
                Case "ANTENATALSUMMARY"
                    divPeriod.Visible = False
                    LoadAntinatalSummaryPrint()
                Case "PHYSIORESULTPRINT"
                    divPeriod.Visible = False
                    LoadPhysiotherapyResult()
                Case "LASERHAIRREMOVAL"
                    divPeriod.Visible = False
                    LoadLaserHairRemovalPrint()
                Case "EMR_ERDISCHARGESUMMARY"
                    divPeriod.Visible = False
                    LoadERDischargeSummaryPrint()
                Case "EMR_DYNAMICPAGEPRINT"
                    divPeriod.Visible = False
                    LoadEmrDynamicPagePrint()
                Case "CPOEMEDICINESOP"
                    divPeriod.Visible = False
                    ' The CPOE outpatient medicines view reuses the prescription loader, with the
                    ' same language parameter.
                    LoadPrescriptionDetails(Request("PrescRegLang"))
                Case "CPOEMEDICINESIP"
                    divPeriod.Visible = False
                    LoadIPInvestigations()
                Case "EMRMICROBIOLOGY"
                    divPeriod.Visible = False
                    LoadMicroBiologyRequest()
                Case "MRIREQUESTFORM"
                    divPeriod.Visible = False
                    LoadMRIRequestForm()
                Case "ADMISSIONHISTORY"
                    divPeriod.Visible = False
                    LoadAdmissionHistory()
                Case "ANASTHESIARECORD"
                    divPeriod.Visible = False
                    LoadAnasthesiaRecord()
                Case "INFORMEDCONSENT"
                    divPeriod.Visible = False
                    LoadInformedConsent()
                Case "REFERENCEREQUEST"
                    divPeriod.Visible = False
                    LoadReferenceRequest()
                Case "ELECTRONEURO"
                    divPeriod.Visible = False
                    LoadElectroNeurophysiology()
                Case "SURGERYDECLARATIONFORM"
                    divPeriod.Visible = False
                    SurgeryDeclarationForm()
                Case "GRAPHICALASESS"
                    divPeriod.Visible = False
                    GraphicalAssessment()
                Case "POSTOPORDERS"
                    divPeriod.Visible = False
                    LoadPostOPOrderSchedule()
                Case "ANTENATALCARD"
                    divPeriod.Visible = False
                    LoadAntinatalCardPrint()
            End Select
        End If
    End Sub

End Class
