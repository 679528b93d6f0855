Namespace Cylaza.Sysatro.CAS.Domain
    Public Class VitalsBLL
        Public Function RetrieveByVisitDate(ByVal ptNo As String, ByVal count As Integer, ByVal visitDate As Date, ByVal visitNo As String, ByVal option1 As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
