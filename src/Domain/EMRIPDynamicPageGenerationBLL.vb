Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>EMR pages built from a stored layout of controls (EDN_SLNO, EDN_PARENTSLNO, EDC_CONTROLTYPE) and the data saved in them (ICC_DATA).</summary>
    Public Class EMRIPDynamicPageGenerationBLL
        ''' <summary>The page of this type filled with the data saved under the entry (IcnSlno, or PriorIcnSlno when the
        ''' data is not loaded from the current entry; without one, the entry saved at the consultation OpnKey, or
        ''' PriorOpnKey), as HTML: a NEWDIV control opens a titled section, every other control prints its label and saved value.</summary>
        Public Function LoadHTMLForDynamicPagePrint(ByVal pageDto As EMRIPDynamicPageGenerationDto, ByVal savedData As DataTable, ByVal loadData As Boolean, ByVal callFrom As String) As String
            Dim dt As DataTable = GetTable("SELECT c.edn_slno, c.edn_label, c.edc_controltype, d.icc_data FROM dynpagecontrol c " &
                                           "LEFT JOIN dynpagedata d ON d.edn_slno = c.edn_slno AND (d.icn_slno = @p1 OR (COALESCE(@p1, '') = '' AND d.opnkey = @p2)) WHERE c.edn_type = @p0 ORDER BY c.edn_slno",
                                           pageDto.EdnType, If(loadData, pageDto.IcnSlno, pageDto.PriorIcnSlno), If(loadData, pageDto.OpnKey, pageDto.PriorOpnKey))
            Dim html As New System.Text.StringBuilder("<table class='TableData'>")
            For Each row As DataRow In dt.Rows
                If row("edc_controltype").ToString() = "NEWDIV" Then
                    html.Append("<tr><td colspan='2' class='PrintSubTitle'>" & HttpUtility.HtmlEncode(row("edn_label").ToString()) & "</td></tr>")
                Else
                    html.Append("<tr><td>" & HttpUtility.HtmlEncode(row("edn_label").ToString()) & "</td><td>" & HttpUtility.HtmlEncode(row("icc_data").ToString()) & "</td></tr>")
                End If
            Next
            Return html.Append("</table>").ToString()
        End Function
    End Class
End Namespace
