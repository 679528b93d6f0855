Namespace Cylaza.Sysatro.CAS.Domain
    Public Class CareDeskBLL
        ''' <summary>The doctor's nurses' assessment of the visit, as HTML: one table a section, a row a question and its answer.</summary>
        Public Function EMR_NursesAssessment(ByVal ptNo As String, ByVal doCode As String, ByVal opnKey As String, ByVal mhCode As String, ByVal cModule As String, ByVal visitNo As String, ByVal visitDate As String, ByVal entryFrom As String, ByVal fromPrint As String) As String
            Dim dt As DataTable = GetTable("SELECT section, question, answer FROM nurseassessment WHERE pt_no = @p0 AND visitno = @p1 AND do_code = @p2 ORDER BY sortorder", ptNo, visitNo, doCode)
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

        ''' <summary>The hospital's name (MHC_DESC) and emergency phone number (PHNO).</summary>
        Public Function GetEmergencyPhno(ByVal hoCode As String) As DataTable
            Return GetTable("SELECT m.mhc_desc, h.emergencyphonenumber AS phno FROM multihospital m LEFT JOIN hospitalsettings h ON h.mh_code = m.mh_code WHERE m.mh_code = @p0", hoCode)
        End Function

        ''' <summary>The nurses' notes of the visit, latest first (NA_SLNO, NAD_ARRIVALTIME).</summary>
        Public Function GetLastNurseNotes(ByVal ptNo As String, ByVal visitNo As String) As DataTable
            Return GetTable("SELECT * FROM nursenotes WHERE pt_no = @p0 AND visitno = @p1 ORDER BY na_slno DESC", ptNo, visitNo)
        End Function

        ''' <summary>The nurses' notes of one type (e.g. ERASSESSMENT) of the visit, latest first.</summary>
        Public Function GetNurseNotes(ByVal ptNo As String, ByVal visitNo As String, ByVal noteType As String) As DataTable
            Return GetTable("SELECT * FROM nursenotes WHERE pt_no = @p0 AND visitno = @p1 AND notetype = @p2 ORDER BY na_slno DESC", ptNo, visitNo, noteType)
        End Function

        ''' <summary>The emergency discharge summary (ODC_ columns) the doctor wrote for the visit at this hospital.</summary>
        Public Function loadERDischargeSummary(ByVal doCode As String, ByVal ptNo As String, ByVal visitNo As String, ByVal hoCode As String) As DataTable
            Return GetTable("SELECT * FROM erdischarge WHERE do_code = @p0 AND pt_no = @p1 AND visitno = @p2 AND mh_code = @p3", doCode, ptNo, visitNo, hoCode)
        End Function
    End Class
End Namespace
