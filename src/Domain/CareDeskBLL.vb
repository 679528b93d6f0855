Namespace Cylaza.Sysatro.CAS.Domain
    Public Class CareDeskBLL
        ''' <summary>The nurses' assessment of the visit, as HTML: one table a section, a row a question and its answer.</summary>
        Public Function EMR_NursesAssessment(ByVal ptNo As String, ByVal doCode As String, ByVal opnKey As String, ByVal mhCode As String, ByVal cModule As String, ByVal visitNo As String, ByVal visitDate As String, ByVal entryFrom As String, ByVal fromPrint As String) As String
            Dim dt As DataTable = GetTable("SELECT section, question, answer FROM nurseassessment WHERE pt_no = @p0 AND visitno = @p1 ORDER BY sortorder", ptNo, visitNo)
            Dim html As New System.Text.StringBuilder
            Dim section As String = Nothing
            For Each row As DataRow In dt.Rows
                If row("section").ToString() <> section Then
                    If section IsNot Nothing Then html.Append("</table>")
                    section = row("section").ToString()
                    html.Append("<div class='PrintSubTitle'>" & HttpUtility.HtmlEncode(section) & "</div><table class='TableData'>")
                End If
                html.Append("<tr><td>" & HttpUtility.HtmlEncode(row("question").ToString()) & "</td><td>" & HttpUtility.HtmlEncode(row("answer").ToString()) & "</td></tr>")
            Next
            If section IsNot Nothing Then html.Append("</table>")
            Return html.ToString()
        End Function

        Public Function GetEmergencyPhno(ByVal hoCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetLastNurseNotes(ByVal ptNo As String, ByVal visitNo As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetNurseNotes(ByVal ptNo As String, ByVal visitNo As String, ByVal noteType As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function loadERDischargeSummary(ByVal doCode As String, ByVal ptNo As String, ByVal visitNo As String, ByVal hoCode As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
