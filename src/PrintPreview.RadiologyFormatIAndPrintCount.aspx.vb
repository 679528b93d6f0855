Imports System.Web.Services
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web
Imports System.Reflection
Imports System.Collections.Generic
Imports System.IO
Imports System.Data
Imports System.Web.UI
Imports System.Globalization
Imports System.Text


Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the radiology order print page. It reads the GraphicalRadiology.html template and
    ''' fills its bracketed placeholders from the patient and doctor lookups. It then builds an
    ''' orders table from the saved graphical radiology rows, puts the result into PrintAreaDiv and
    ''' queues the browser print dialog. Any exception is written to the log file, and the print
    ''' area is left without the filled template.
    ''' </summary>
    Private Sub GraphicalRadOrder()
        Dim ObjHOSP As New HospitalBLL
        Try
            RunScript("$('#divPeriod').hide();", True)
            spTitle.InnerText = ""
            ' The template path is the application root plus the html folder. The whole file is
            ' read and then HTML-decoded, so placeholders stored entity-encoded in the template
            ' become plain text before the Replace calls below look for them.
            Dim strHtmlPath As String = Server.MapPath("~") & "\html\"
            Dim file As New System.IO.FileInfo(strHtmlPath & "GraphicalRadiology.html")
            Dim sr As StreamReader = file.OpenText()
            Dim strHtml As String = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            Dim objPatientBll As New PatientBLL()
            Dim dtPaient As New DataTable()
            ' The patient comes from the PT_NO query value, and only Rows(0) of the result is read
            ' afterwards.
            dtPaient = objPatientBll.GetPatientById(Request("PT_NO"), "", "", "", "")
            Dim objDrBll As New DoctorBLL()
            Dim dtDoctor As New DataTable
            ' The doctor filter is built as a string with every single quote in DoCode doubled, so
            ' O'Neil is embedded as 'O''Neil'. The Rows(0) reads further down expect at least one
            ' matching doctor row.
            dtDoctor = objDrBll.GetDatatable("A.DO_CODE = '" & Replace(Request("DoCode"), "'", "''") & "'", "", "", "")

            ' Header placeholders are filled only when a patient row exists; otherwise they stay
            ' as bracketed text, while the heading and orders table below are still produced.
            If dtPaient.Rows.Count > 0 Then

                Dim objGen As New GenFunction
                objGen.HospitalInformation(strHtml, "")

                strHtml = strHtml.Replace("[PatientID]", dtPaient.Rows(0)("PT_NO"))
                ' ProperCase capitalises each word, so "JOHN SMITH" prints as "John Smith".
                strHtml = strHtml.Replace("[PatientName]", StrConv(dtPaient.Rows(0)("PTC_PTNAME"), VbStrConv.ProperCase))
                strHtml = strHtml.Replace("[Sex]", GetGender(CStr(dtPaient.Rows(0)("PTC_SEX"))))
                strHtml = strHtml.Replace("[Age]", dtPaient.Rows(0)("PtAge").ToString())


                If IsDBNull(dtPaient.Rows(0)("PTD_DOB")) Then
                    strHtml = strHtml.Replace("[DOB]", "")
                Else
                    ' Invariant culture with dd/MM/yyyy keeps the output independent of the server
                    ' culture, so 5 March 2001 always prints as 05/03/2001.
                    strHtml = strHtml.Replace("[DOB]", CDate(dtPaient.Rows(0)("PTD_DOB")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                End If


                If Request("VisitDate").Trim.Length > 0 Then
                    ' VisitDate comes straight from the query string, so it is HTML-encoded before
                    ' it goes into the page.
                    strHtml = strHtml.Replace("[DoVisit]", Server.HtmlEncode(Request("VisitDate")))
                Else
                    strHtml = strHtml.Replace("[DoVisit]", "")
                End If

                ' A single timestamp is captured so that the signature line and the [PrintDate]
                ' placeholder show exactly the same time.
                Dim dtPrintDate As DateTime = DateTime.Now
                strHtml = strHtml.Replace("[Mobile]", dtPaient.Rows(0)("PTC_MOBILE").ToString())
                strHtml = strHtml.Replace("[Mobile]", dtPaient.Rows(0)("PTC_MOBILE").ToString())


                strHtml = strHtml.Replace("[DoctorName]", dtDoctor.Rows(0)("DocName").ToString())


                ' Produces text such as "Electronically signed by Dr. Name, Qualification,
                ' Speciality on dd/MM/yyyy hh:mm:ss tt", using a 12-hour clock with an AM/PM
                ' suffix.
                strHtml = strHtml.Replace("[DoctorNameBelow]", "Electronically signed by <strong style='white-space: pre-wrap;'>Dr. " & dtDoctor.Rows(0)("DocName").ToString() + ", " + dtDoctor.Rows(0)("DocQualification").ToString() + ", " +
                                          dtDoctor.Rows(0)("DocSpeciality").ToString() + "</strong> on " + dtPrintDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))

                strHtml = strHtml.Replace("[DocQualification]", dtDoctor.Rows(0)("DocQualification").ToString())
                strHtml = strHtml.Replace("[Speciality]", dtDoctor.Rows(0)("DocSpeciality").ToString())


                strHtml = strHtml.Replace("[Nationality]", dtPaient.Rows(0)("PTC_NATIONALITY").ToString())


                strHtml = strHtml.Replace("[PrintDate]", dtPrintDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                Dim strRegDate As String
                If IsDBNull(dtPaient.Rows(0)("PTD_DATE")) Then
                    strRegDate = ""
                Else
                    strRegDate = CDate(dtPaient.Rows(0)("PTD_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                End If


                strHtml = strHtml.Replace("[RegDate]", strRegDate)

                ' The logged-in user's name comes from session state and is proper-cased in the
                ' same way as the patient name.
                strHtml = strHtml.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))


                Dim strDetail As New StringBuilder


                ' The browser fetches the signature image from AjaxRequest.aspx using the doctor's
                ' docode. The relative ../ path is resolved against this page's URL.
                strHtml = strHtml.Replace("[DigSign]", "<div><img SRC='../AjaxRequest.aspx?ReqType=EMR-GetDocSignature&docode=" & dtDoctor.Rows(0)("docode") & "' /></div>")

            End If

            Dim objGenFunction As New GenFunction
            Dim sw As New StringWriter()
            Dim objHtmlTextWriter As New HtmlTextWriter(sw)
            Dim objLabBll As New GraphicalRadiologyBLL
            Dim stbRadOrder As New Text.StringBuilder
            Dim dtScheduleItem As New DataTable
            Dim index As Integer = 0
            Dim FuturePrintDatacheck As Boolean = False
            ' This sits outside the patient check, so the heading reads Radiology Order even when
            ' no patient row was found.
            strHtml = strHtml.Replace("[Head]", "Radiology Order")
            Dim PrintDate As Date
            dtScheduleItem = objLabBll.GetSavedData(Request("pt_no"), Request("VisitNo"), Request("DoCode"), Nothing)
            ' A DataView with an empty filter and a Vsd_date sort returns the rows in ascending
            ' date order. The loop depends on this order, because it emits a date heading only
            ' when a row's date differs from the row before it.
            dtScheduleItem = New DataView(dtScheduleItem, "", "Vsd_date", DataViewRowState.CurrentRows).ToTable()
            objGenFunction.ConvertToDate(Request("VisitDate"), PrintDate, "dd/MM/yyyy")
            ' PrevDate starts at the default Date value, so the first order row normally gets a
            ' date heading.
            Dim PrevDate As Date
            If dtScheduleItem.Rows.Count > 0 Then


                stbRadOrder.AppendLine("<table id='GraphRadTable' class='TableData' width='100%'>")


                stbRadOrder.AppendLine("<tr>")
                stbRadOrder.AppendLine("<th style='text-align:left;width:2%;color:black;' bgcolor='#F5F5F5'>Sl#</th>")
                stbRadOrder.AppendLine("<th style='text-align:left; width:8%;color:black;' bgcolor='#F5F5F5'>CPT Code</th>")
                stbRadOrder.AppendLine("<th style='text-align:left;width:30%;color:black;' bgcolor='#F5F5F5'>Body Part/Organ</th>")
                stbRadOrder.AppendLine("<th style='text-align:left;width:10%;color:black;' bgcolor='#F5F5F5'>Direction</th>")
                ' The Total no view and Rate columns are still emitted but hidden with
                ' display:none. This keeps eight cells per row, matching the colspan='8' heading
                ' rows.
                stbRadOrder.AppendLine("<th style='text-align:left;width:10%;display:none;color:black;' bgcolor='#F5F5F5'>Total no view</th>")
                stbRadOrder.AppendLine("<th style='text-align:left; width:15%;color:black;' bgcolor='#F5F5F5'>Clinical info</th>")
                stbRadOrder.AppendLine("<th style='text-align:left;width:15%;color:black;' bgcolor='#F5F5F5'>Instruction to technician</th>")
                stbRadOrder.AppendLine("<th style='text-align:right;width:10%;display:none;color:black; ' bgcolor='#F5F5F5'>Rate</th>")

                stbRadOrder.AppendLine("</tr>")

                For Each dr As DataRow In dtScheduleItem.Rows
                    ' The serial number runs continuously from 1 across all date groups and does
                    ' not restart for each date.
                    index += 1
                    ' The Future Orders banner is emitted once, before the first row whose date
                    ' differs from the visit date. For example, with a visit date of 10/01 and
                    ' rows dated 10/01, 10/01 and 15/01, the banner appears just above the 15/01
                    ' heading. If the first row already differs, the banner comes first.
                    If PrintDate <> dr("vsd_date") And FuturePrintDatacheck = False Then
                        stbRadOrder.AppendLine("<tr>")
                        stbRadOrder.AppendLine("<td colspan='8' style='font-weight:bold;'>Future Orders</td>")
                        stbRadOrder.AppendLine("</tr>")
                        FuturePrintDatacheck = True

                    End If


                    ' A bold date row opens each new date group. Because the rows are sorted, each
                    ' distinct date gets one heading.
                    If PrevDate <> dr("vsd_date") Then

                        stbRadOrder.AppendLine("<tr>")

                        stbRadOrder.AppendLine("<td colspan='8' style='font-weight:bold;'>" + objGenFunction.GetDateString(dr("vsd_date"), "dd/MM/yyyy") + "</td>")
                        stbRadOrder.AppendLine("</tr>")
                    End If

                    stbRadOrder.AppendLine("<tr>")
                    stbRadOrder.AppendLine("<td>" & index & "</td>")
                    stbRadOrder.AppendLine("<td>" & dr("cpt_code") & "</td>")

                    stbRadOrder.AppendLine("<td style='white-space:pre-wrap;word-break: break-all;' ><label class='GraphTd'>" & dr("Organs") & "</label>")
                    stbRadOrder.AppendLine("<br/><b>CPT Desc :</b>" & dr("pdc_desc") & "</td>")
                    stbRadOrder.AppendLine("<td>" & dr("Direction") & "</td>")
                    stbRadOrder.AppendLine("<td style='display:none;'>" & dr("TotalView") & "</td>")
                    ' Concatenating "" turns a DBNull value into an empty string before HtmlEncode
                    ' is called. The same is done for Instructions on the next line.
                    stbRadOrder.AppendLine("<td style='white-space:pre-wrap;word-break: break-all;' class='GraphTd'>" & HttpUtility.HtmlEncode(dr("ClinicalInfo") & "") & "</td>")
                    stbRadOrder.AppendLine("<td style='white-space:pre-wrap;word-break: break-all;' class='GraphTd'>" & HttpUtility.HtmlEncode(dr("Instructions") & "") & "</td>")
                    stbRadOrder.AppendLine("<td style='text-align:right;display:none;'>" & dr("PDN_RATE") & "</td>")
                    stbRadOrder.AppendLine("</tr>")
                    ' The date is remembered so the next row can be compared with it for grouping.
                    PrevDate = dr("vsd_date")
                Next
                stbRadOrder.AppendLine("</table>")
            End If

            ' When there are no saved orders, stbRadOrder is empty, so [Details] is replaced with
            ' nothing and no table is shown.
            strHtml = strHtml.Replace("[Details]", stbRadOrder.ToString())

            PrintAreaDiv.InnerHtml = strHtml
            ' Printing waits for the window load event, so images such as the doctor's signature
            ' have loaded before the print dialog opens.
            RunScript(" $(window).load(function () { window.print(); });", True)

        Catch ex As Exception
            Dim ObjGenFun As New GenFunction
            ObjGenFun.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Works out the user's print rights from their menu data. Rows with either of the two unique
    ''' IDs show the print certificate image and set the hidden field. Rights becomes O when the ORG
    ''' entry exists, otherwise D when the DUP entry exists, and is left unchanged when neither
    ''' exists. Returns True on success, or False after logging an exception.
    ''' </summary>
    Private Function LoadSpecificRights(ByRef Rights As String) As Boolean
        Dim objMenuBLL As New MenuBLL()
        Dim dtDirectMenu As New DataTable()
        Dim objGenFunction As New GenFunction
        Dim strOrgRights As String = ""
        Dim strDupRights As String = ""

        Try
            ' The menu is looked up with the session's hospital code, user code and user name plus
            ' the fixed values "WE" and "S".
            dtDirectMenu = objMenuBLL.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "WE", "S", "")

            If dtDirectMenu.Rows.Count > 0 Then
                For Each dr As DataRow In dtDirectMenu.Select()
                    ' IIf maps a DBNull unique ID to "" so that both string comparisons work on
                    ' rows without an ID.
                    If IIf(IsDBNull(dr("CMENU_UNIQUEID")), "", dr("CMENU_UNIQUEID")) = "ACCWOUNDREGPRINTORG" Or IIf(IsDBNull(dr("CMENU_UNIQUEID")), "", dr("CMENU_UNIQUEID")) = "ACCWOUNDREGPRINTDUP" Then
                        RunScript("$('#imgPrintCertificate').show();", True)

                        If dr("CMENU_UNIQUEID") = "ACCWOUNDREGPRINTORG" Then
                            ' The hidden field keeps whichever matching row came last, while
                            ' Rights always prefers O. For example, rows ORG then DUP leave
                            ' hiduserRights at D but still return Rights as O.
                            hiduserRights.Value = ("O")
                            strOrgRights = ("O")
                        ElseIf dr("CMENU_UNIQUEID") = "ACCWOUNDREGPRINTDUP" Then
                            hiduserRights.Value = ("D")
                            strDupRights = "D"
                        End If
                    End If
                Next
            End If

            ' O takes precedence over D regardless of the order in which the rows were read.
            If strOrgRights <> "" Then
                Rights = "O"
            ElseIf strDupRights <> "" Then
                Rights = "D"
            End If

            Return True
        Catch ex As Exception
            objGenFunction.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A static page method that client script can call through ASP.NET AJAX. It returns the
    ''' strings "true" or "false", or "" when an exception was logged. The dictionary must contain
    ''' ArSlno, PtNo, visitNo and Rights; a missing key raises KeyNotFoundException, which ends in
    ''' the "" result.
    ''' </summary>
    <WebMethod()>
    Public Shared Function SavePrintCount(paramData As Dictionary(Of String, String)) As String
        Dim objAccidentRegBll As New AccidentRegWoundCertificateBLL
        Try
            ' An empty ArSlno returns "false" without any print log being saved.
            If paramData("ArSlno") <> "" Then
                If objAccidentRegBll.SavePrintLog(paramData("ArSlno"), paramData("PtNo"), paramData("visitNo"), paramData("Rights")) = True Then
                    Return "true"
                Else
                    Return "false"
                End If
            End If
            Return "false"
        Catch ex As Exception
            Dim ObjGenFun As New GenFunction
            ObjGenFun.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the HTML for scan results. It looks them up by bill number when one is given,
    ''' otherwise by a date range and an optional procedure code. For each scan it concatenates an
    ''' examination date heading, the result body and an optional impression. It returns "" when
    ''' nothing matches or no criteria were supplied.
    ''' </summary>
    Private Function LoadRadiologyFormatI() As String
        Dim objBll As New LabResultBLL
        Dim dtScan As New DataTable()
        Dim objGen As New GenFunction
        Dim stbHtml As New System.Text.StringBuilder()
        Dim FromDate, ToDate As Date
        Dim strReturnHtml, Details As String
        Dim strHtml As String = ""
        Details = ""
        Dim dtHo As New DataTable()
        Dim ObjHOSP As New HospitalBLL
        Dim strRemarks As String = ""


        Try

            Dim prCode As String
            prCode = ""
            ' PdCode is optional; when absent, an empty procedure code is passed to the date-range
            ' query.
            If IsNothing(Request("PdCode")) = False Then prCode = Request("PdCode")

            ' The query runs only when both dates are given or BillNo is present. In VB, a missing
            ' query value compares equal to "", so with no criteria dtScan stays an empty table
            ' and the method returns "".
            If (CStr(Request("Fdate")) <> "" And CStr(Request("Tdate")) <> "") Or (Len(Request("BillNo")) > 0) Then
                If objGen.ConvertToDate(Request("Fdate"), FromDate, "dd/MM/yyyy") = True Then
                End If
                If objGen.ConvertToDate(Request("Tdate"), ToDate, "dd/MM/yyyy") = True Then
                End If

                ' A bill number takes precedence over the dates. It is trimmed and sent with
                ' Serial, and Nothing is passed for both dates.
                If Len(Request("BillNo")) > 0 Then
                    dtScan = objBll.GetScanResult(CStr(Request("PT_NO")), Nothing, Nothing, Request("BillNo").Trim, Request("Serial"), "", "", "", 0, "", 0)
                Else
                    dtScan = objBll.GetScanResult(CStr(Request("PT_NO")), FromDate, ToDate, "", "", prCode, "", "", 0, "", 0)
                End If
            End If

            If dtScan.Rows.Count > 0 Then

                ' The remarks block is taken only from the first scan row and is positioned
                ' absolutely at the top right, above all the result blocks.
                If Not IsDBNull(dtScan.Rows(0)("DoctorViewRemarks")) Or Not IsDBNull(dtScan.Rows(0)("PatientInformRemarks")) Then
                    strHtml &= "<div style='position:absolute;right:10px; width:50%; float:right;margin-top:-10px'>"
                    If Not IsDBNull(dtScan.Rows(0)("DoctorViewRemarks")) Then
                        strHtml &= "    <span class='TLabel'>Doctor Viewed Remarks</span> "
                        ' Remarks are trimmed and HTML-encoded before they are placed inside the
                        ' value span.
                        strHtml &= "    <span class='TValue'>" + Server.HtmlEncode(Trim(dtScan.Rows(0)("DoctorViewRemarks"))) + "</span> "
                    End If
                    If Not IsDBNull(dtScan.Rows(0)("PatientInformRemarks")) Then
                        If strHtml.ToString.Length > 0 Then
                            strHtml &= "<br/>"
                        End If
                        strHtml &= "    <span class='TLabel'>Patient Informed Remarks</span> "
                        strHtml &= "   <span class='TValue'>" + Server.HtmlEncode(Trim(dtScan.Rows(0)("PatientInformRemarks"))) + "</span> "
                    End If
                    strHtml &= "</div>"
                End If
                For nRow As Integer = 0 To dtScan.Rows.Count - 1
                    'CONTENT
                    strHtml &= "<div class='Radiology' style='margin-bottom: 12px;'>" & "<div class='DateClass' style='color:black;'>Examination Date : " & objGen.GetDateString(dtScan.Rows(nRow)("SCAN_DATE"), "dd/MM/yyyy") & "</div>" & "</div>"
                    ' RESULTFORMATINHTML "Y" sends the stored data through GetRadiologyResultHtml;
                    ' any other value sends it through ConvertRtfToText. The impression below is
                    ' routed by the same flag.
                    If dtScan.Rows(nRow)("RESULTFORMATINHTML") = "Y" Then
                        strHtml &= GetRadiologyResultHtml(dtScan.Rows(nRow)("SCANDATA"), False)
                    Else
                        strHtml &= ConvertRtfToText(dtScan.Rows(nRow)("SCANDATA"), True, True)
                    End If
                    ' The Impression heading and body are added only when the impression column is
                    ' not null.
                    If Not IsDBNull(dtScan.Rows(nRow)("impression")) Then

                        strHtml &= "<div class='ProcTitle' style='color:black;'><b>Impression</b> </div>"
                        If dtScan.Rows(nRow)("RESULTFORMATINHTML") = "Y" Then
                            strHtml &= "<div class='ProcTitle'>" & GetRadiologyResultHtml(dtScan.Rows(nRow)("impression"), False) & "</div>" & "<br/>"
                        Else
                            strHtml &= "<div class='ProcTitle'>" & ConvertRtfToText(dtScan.Rows(nRow)("impression"), True, True) & "</div>" & "<br/>"
                        End If
                    End If
                Next

            End If
            strReturnHtml = strHtml

            Return strReturnHtml
        Catch ex As Exception
            Dim ObjGenFun As New GenFunction
            ObjGenFun.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Load LoadRadiologyFormatI');", False)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Builds the results print page from the RadiologyPrint.html template. It fills the same
    ''' patient and doctor header as GraphicalRadOrder, without the signature or digital-signature
    ''' placeholders. It then fills [Lab] with either radiology results or lab results, depending on
    ''' the Page query value.
    ''' </summary>
    Private Sub LoadRadiologyPrintFormatI()
        Dim ObjHOSP As New HospitalBLL
        Try
            spTitle.InnerText = ""
            Dim strHtmlPath As String = Server.MapPath("~") & "\html\"
            Dim file As New System.IO.FileInfo(strHtmlPath & "RadiologyPrint.html")
            Dim sr As StreamReader = file.OpenText()
            Dim strHtml As String = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            Dim objPatientBll As New PatientBLL()
            Dim dtPaient As New DataTable()
            dtPaient = objPatientBll.GetPatientById(Request("PT_NO"), "", "", "", "")
            Dim objDrBll As New DoctorBLL()
            Dim dtDoctor As New DataTable
            ' This uses the same quote-doubled doctor filter as GraphicalRadOrder, and the header
            ' reads below also expect a matching row.
            dtDoctor = objDrBll.GetDatatable("A.DO_CODE = '" & Replace(Request("DoCode"), "'", "''") & "'", "", "", "")
            Dim objGenFunction As New GenFunction
            If dtPaient.Rows.Count > 0 Then

                objGenFunction.HospitalInformation(strHtml, "")


                strHtml = strHtml.Replace("[PatientID]", dtPaient.Rows(0)("PT_NO"))
                strHtml = strHtml.Replace("[PatientName]", StrConv(dtPaient.Rows(0)("PTC_PTNAME"), VbStrConv.ProperCase))
                strHtml = strHtml.Replace("[Sex]", GetGender(CStr(dtPaient.Rows(0)("PTC_SEX"))))
                strHtml = strHtml.Replace("[Age]", dtPaient.Rows(0)("PtAge").ToString())


                If IsDBNull(dtPaient.Rows(0)("PTD_DOB")) Then
                    strHtml = strHtml.Replace("[DOB]", "")
                Else
                    strHtml = strHtml.Replace("[DOB]", CDate(dtPaient.Rows(0)("PTD_DOB")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                End If

                ' The visit date is encoded for the same reason as in GraphicalRadOrder, and an
                ' empty value clears the placeholder.
                If Request("VisitDate").Trim.Length > 0 Then
                    strHtml = strHtml.Replace("[DoVisit]", Server.HtmlEncode(Request("VisitDate")))
                Else
                    strHtml = strHtml.Replace("[DoVisit]", "")
                End If

                strHtml = strHtml.Replace("[Mobile]", dtPaient.Rows(0)("PTC_MOBILE").ToString())

                strHtml = strHtml.Replace("[DoctorName]", dtDoctor.Rows(0)("DocName").ToString())

                strHtml = strHtml.Replace("[DocQualification]", dtDoctor.Rows(0)("DocQualification").ToString())
                strHtml = strHtml.Replace("[Speciality]", dtDoctor.Rows(0)("DocSpeciality").ToString())


                strHtml = strHtml.Replace("[Nationality]", dtPaient.Rows(0)("PTC_NATIONALITY").ToString())


                ' Here the print time is taken inline from DateTime.Now, in the same invariant
                ' 12-hour format as the order page.
                strHtml = strHtml.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                Dim strRegDate As String
                If IsDBNull(dtPaient.Rows(0)("PTD_DATE")) Then
                    strRegDate = ""
                Else
                    strRegDate = CDate(dtPaient.Rows(0)("PTD_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                End If


                strHtml = strHtml.Replace("[RegDate]", strRegDate)

                ' These replacements run only inside the patient check, like the rest of the
                ' header block.
                strHtml = strHtml.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))
            End If


            Dim sw As New StringWriter()
            Dim objHtmlTextWriter As New HtmlTextWriter(sw)
            Dim objOp As New OpConsultBLL
            Dim dtOp As New OpConsultDto
            Dim PrintTable As String = ""
            Dim strLabcontent As String = ""

            ' This layout shows only results, so the details and treatment placeholders are
            ' cleared rather than filled.
            strHtml = strHtml.Replace("[Details]", "")
            strHtml = strHtml.Replace("[Treatment]", "")

            dtOp = objOp.GetOpConsultation(Request("VisitNo"), Request("pt_no"), Request("DoCode"), "N")


            ' Only the exact value RADIOLOGY selects radiology results. Any other value, including
            ' a missing Page parameter, produces lab results.
            If Request("Page") = "RADIOLOGY" Then
                strLabcontent = LoadRadiologyFormatI()
                strHtml = strHtml.Replace("[Patient Treatment Summary]", "Radiology Results")
            Else
                strLabcontent = LoadLabResult()
                strHtml = strHtml.Replace("[Patient Treatment Summary]", "Lab Results")
            End If

            ' A subtitle is prepended only when there is content. The radiology subtitle is
            ' emitted hidden because the page title placeholder already reads Radiology Results.
            If strLabcontent <> "" Then

                If Request("Page") = "RADIOLOGY" Then
                    strLabcontent = "<h3 class='PrintSubTitle' style='display:none;'>Radiology Results</h3> <br/>" + strLabcontent

                Else
                    strLabcontent = "<h3 class='PrintSubTitle' >Lab Results</h3> <br/>" + strLabcontent

                End If
            End If

            ' When no results were found, [Lab] is replaced with an empty string and only the
            ' header remains.
            strHtml = strHtml.Replace("[Lab]", strLabcontent)

            ' Unlike GraphicalRadOrder, this method queues no print script after filling the print
            ' area.
            PrintAreaDiv.InnerHtml = strHtml
        Catch ex As Exception
            Dim ObjGenFun As New GenFunction
            ObjGenFun.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
