Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>Registers a start-up script on this page.</summary>
    Private Sub RunScript(ByVal Script As String, ByVal AddScriptTags As Boolean)
        ' A new GenFunction is created on every call, and the page itself is passed in so the
        ' script is registered against this page; AddScriptTags is forwarded unchanged.
        Dim objGen As New GenFunction
        objGen.RunScript(Me, Script, AddScriptTags)
    End Sub

    ''' <summary>The visit's eye examination, its services and medicines, as HTML, for the eye examination summary.</summary>
    Private Function EyeExamSummary(ByVal PtNo As String, ByVal DoCode As String, ByVal VisitNo As String, ByVal Type As String) As String
        Dim objBLL As New SpectacleBLL
        Dim dtEye As DataTable
        Dim sb As New System.Text.StringBuilder
        ' Signed values are kept as a sign ("+" or "-") and the number.
        Dim Lens = Function(Sign As Object, Value As Object) If(IsDBNull(Value), "", Sign.ToString() & Convert.ToDecimal(Value).ToString("0.00"))
        ' Inpatient prints pick the examination by the EyeCode request value, where Val turns a
        ' missing or non-numeric value into 0; every other type passes 0.
        If Type = "IP" Then
            dtEye = objBLL.GetSpectaclePrescriptionforprint(PtNo, VisitNo, DoCode, Val(Request("EyeCode")))
        Else
            dtEye = objBLL.GetSpectaclePrescriptionforprint(PtNo, VisitNo, DoCode, 0)
        End If
        ' With no examination row the result is only the services and medicines, so the eye table
        ' and the advice line are left out.
        If dtEye.Rows.Count = 0 Then Return VisitServicesAndMedicines(PtNo, DoCode, VisitNo)
        ' Only the first row is printed; any further rows returned are ignored.
        With dtEye.Rows(0)
            sb.AppendLine("<div class='PrintSubTitle'>Eye Examination</div>")
            sb.AppendLine("<table class='TableData' style='width:100%;'><tr><td class='TableHead'>Eye</td><td class='TableHead'>Sph</td><td class='TableHead'>Cyl</td><td class='TableHead'>Axis</td><td class='TableHead'>Near (Add)</td><td class='TableHead'>Remarks</td></tr>")
            ' Lens joins the stored sign to the value at two decimals, e.g. sign "-" and 1.5 give
            ' "-1.50", and a DBNull value gives an empty cell. Axis and remark go through "" &
            ' first, so a DBNull becomes an empty string before encoding.
            sb.AppendLine("<tr><td>Right</td><td>" & Lens(.Item("SPHRIGHT_PLUS"), .Item("SP_RIGHT_VAL")) & "</td><td>" & Lens(.Item("CYLRIGHT_PLUS"), .Item("CYL_RIGHT_VAL")) & "</td><td>" & HttpUtility.HtmlEncode("" & .Item("CYL_RIGHT_AXIS")) &
                          "</td><td>" & Lens(.Item("NEAR_RIGHT_PLUS"), .Item("RIGHT_NEAR")) & "</td><td>" & HttpUtility.HtmlEncode("" & .Item("ANT_RIGHT_REMARK")) & "</td></tr>")
            sb.AppendLine("<tr><td>Left</td><td>" & Lens(.Item("SPHLEFT_PLUS"), .Item("SP_LEFT_VAL")) & "</td><td>" & Lens(.Item("CYLLEFT_PLUS"), .Item("CYL_LEFT_VAL")) & "</td><td>" & HttpUtility.HtmlEncode("" & .Item("CYL_LEFT_AXIS")) &
                          "</td><td>" & Lens(.Item("NEAR_LEFT_PLUS"), .Item("LEFT_NEAR")) & "</td><td>" & HttpUtility.HtmlEncode("" & .Item("ANT_LEFT_REMARK")) & "</td></tr>")
            sb.AppendLine("</table>")
            sb.AppendLine("<div>Advice: " & HttpUtility.HtmlEncode("" & .Item("eec_Advice")) & "</div>")
        End With
        ' The services and medicines follow the eye table, so both return paths end with the same
        ' sections.
        Return sb.Append(VisitServicesAndMedicines(PtNo, DoCode, VisitNo)).ToString()
    End Function

    ''' <summary>The visit's eye examination, its services and medicines, as HTML, for the eye examination summary (second layout).</summary>
    Private Function EyeExaminSummary(ByVal PtNo As String, ByVal DoCode As String, ByVal VisitNo As String) As String
        Dim objBLL As New SpectacleBLL
        Dim dtEye As DataTable
        Dim sb As New System.Text.StringBuilder
        ' Here the sign comes from the number itself: positives get "+", negatives keep the "-"
        ' that ToString writes, and zero gets none. For example, 1.25 gives "+1.25", -0.5 gives
        ' "-0.50" and 0 gives "0.00"; DBNull gives an empty cell.
        Dim Lens = Function(Value As Object) If(IsDBNull(Value), "", If(Convert.ToDecimal(Value) > 0, "+", "") & Convert.ToDecimal(Value).ToString("0.00"))
        ' "" & turns DBNull into an empty string before HTML encoding, so null columns print as
        ' blank cells.
        Dim Plain = Function(Value As Object) HttpUtility.HtmlEncode("" & Value)
        ' Unlike EyeExamSummary, the eye code is 0 here whatever the visit type.
        dtEye = objBLL.GetSpectaclePrescriptionforprint(PtNo, VisitNo, DoCode, 0)
        ' Same fallback as EyeExamSummary: with no examination row, only the services and
        ' medicines are returned.
        If dtEye.Rows.Count = 0 Then Return VisitServicesAndMedicines(PtNo, DoCode, VisitNo)
        With dtEye.Rows(0)
            sb.AppendLine("<div class='PrintSubTitle'>Eye Examination</div>")
            sb.AppendLine("<table class='TableData' style='width:100%;'><tr><td class='TableHead'></td><td class='TableHead'>Sph</td><td class='TableHead'>Cyl</td><td class='TableHead'>Axis</td><td class='TableHead'>Vision</td></tr>")
            ' Four rows follow, distance then near for the right eye and then for the left; each
            ' reads the sph, cyl, axis and vision columns for its own eye and distance.
            sb.AppendLine("<tr><td>Right distance</td><td>" & Lens(.Item("eec_dvrsph")) & "</td><td>" & Lens(.Item("eec_dvrcyl")) & "</td><td>" & Plain(.Item("een_dvrAxis")) & "</td><td>" & Plain(.Item("eec_dvrVision")) & "</td></tr>")
            sb.AppendLine("<tr><td>Right near</td><td>" & Lens(.Item("eec_nvrsph")) & "</td><td>" & Lens(.Item("eec_nvrcyl")) & "</td><td>" & Plain(.Item("een_nvrAxis")) & "</td><td>" & Plain(.Item("eec_nvrVision")) & "</td></tr>")
            sb.AppendLine("<tr><td>Left distance</td><td>" & Lens(.Item("eec_dvlsph")) & "</td><td>" & Lens(.Item("eec_dvlcyl")) & "</td><td>" & Plain(.Item("een_dvlAxis")) & "</td><td>" & Plain(.Item("eec_dvlVision")) & "</td></tr>")
            sb.AppendLine("<tr><td>Left near</td><td>" & Lens(.Item("eec_nvlsph")) & "</td><td>" & Lens(.Item("eec_nvlcyl")) & "</td><td>" & Plain(.Item("een_nvlAxis")) & "</td><td>" & Plain(.Item("eec_nvlVision")) & "</td></tr>")
            sb.AppendLine("</table>")
            ' IPD, bifocals and tint are printed as stored, encoded but with no unit added.
            sb.AppendLine("<div>IPD: " & Plain(.Item("eec_ipd")) & " Bifocals: " & Plain(.Item("eec_Bifocals")) & " Tint: " & Plain(.Item("eec_Tint")) & "</div>")
            sb.AppendLine("<div>Advice: " & Plain(.Item("eec_Advice")) & "</div>")
        End With
        Return sb.Append(VisitServicesAndMedicines(PtNo, DoCode, VisitNo)).ToString()
    End Function

    ''' <summary>The additional services (investigations and procedures) and the medicines ordered at the visit's consultation,
    ''' as HTML tables in the style of the eye examination's; a visit with none prints neither table.</summary>
    Private Function VisitServicesAndMedicines(ByVal PtNo As String, ByVal DoCode As String, ByVal VisitNo As String) As String
        ' The consultation found for this visit, patient and doctor supplies OpnKey, which keys
        ' both the services lookup and the medicines lookup below.
        Dim objConsult As OpConsultDto = New OpConsultBLL().GetOpConsultation(VisitNo, PtNo, DoCode)
        ' InvestigationType.All brings every kind of service into one table.
        Dim dtServices As DataTable = New InvestigationBLL().LoadInvestigations(objConsult.OpnKey, InvestigationDto.InvestigationType.All, DoCode)
        Dim dtMedicines As DataTable = New PrescriptionBLL().LoadPrescription(objConsult.OpnKey, "")
        Dim sb As New System.Text.StringBuilder
        Dim Plain = Function(Value As Object) HttpUtility.HtmlEncode("" & Value)
        ' Each section is written only when its table has rows, so a visit with neither returns an
        ' empty string.
        If dtServices.Rows.Count > 0 Then
            sb.AppendLine("<div class='PrintSubTitle'>Additional Services</div>")
            sb.AppendLine("<table class='TableData' style='width:100%;'><tr><td class='TableHead'>Service</td><td class='TableHead'>CPT Code</td><td class='TableHead'>Quantity</td><td class='TableHead'>Remarks</td></tr>")
            For Each dr As DataRow In dtServices.Rows
                sb.AppendLine("<tr><td>" & Plain(dr("Description")) & "</td><td>" & Plain(dr("CPT")) & "</td><td>" & Plain(dr("Qty")) & "</td><td>" & Plain(dr("Remarks")) & "</td></tr>")
            Next
            sb.AppendLine("</table>")
        End If
        If dtMedicines.Rows.Count > 0 Then
            sb.AppendLine("<div class='PrintSubTitle'>Medicines</div>")
            sb.AppendLine("<table class='TableData' style='width:100%;'><tr><td class='TableHead'>Medicine</td><td class='TableHead'>Dosage</td><td class='TableHead'>Frequency</td><td class='TableHead'>Route</td><td class='TableHead'>Period</td><td class='TableHead'>Remarks</td></tr>")
            For Each dr As DataRow In dtMedicines.Rows
                ' Dosage with its unit, and period with its type, are joined by a space before
                ' encoding; for example, Dosage 5 and UOM "ml" give "5 ml". When both are null,
                ' the cell holds a single space.
                sb.AppendLine("<tr><td>" & Plain(dr("MedicineName")) & "</td><td>" & Plain(dr("Dosage") & " " & dr("UOM")) & "</td><td>" & Plain(dr("Frequency")) & "</td><td>" & Plain(dr("Route")) &
                              "</td><td>" & Plain(dr("Period") & " " & dr("PeriodTypeDesc")) & "</td><td>" & Plain(dr("Remarks")) & "</td></tr>")
            Next
            sb.AppendLine("</table>")
        End If
        Return sb.ToString()
    End Function

End Class
