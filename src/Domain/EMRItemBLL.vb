Namespace Cylaza.Sysatro.CAS.Domain
    Public Class EMRItemBLL
        Public Function LoadCompExam(ByVal opnKey As Long, ByVal compExamType As String, ByVal ptNo As String, ByVal doCode As String, ByVal visitNo As String, ByVal status As String, ByVal slNo As Integer) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
