Namespace Cylaza.Sysatro.CAS.Domain
    Public Class EMRItemBLL
        ''' <summary>The consultation's examination items (DESCRIPTION, REMARKS, COMPEXAMTYPE, Period, PERIODTYPE); of one type when compExamType is given.</summary>
        Public Function LoadCompExam(ByVal opnKey As Long, ByVal compExamType As String, ByVal ptNo As String, ByVal doCode As String, ByVal visitNo As String, ByVal status As String, ByVal slNo As Integer) As DataTable
            Return GetTable("SELECT * FROM compexam WHERE opn_key = @p0::int AND (coalesce(@p1, '') = '' OR compexamtype::text = @p1) ORDER BY ce_slno", opnKey, compExamType)
        End Function
    End Class
End Namespace
