Namespace Cylaza.Sysatro.CAS.Domain
    Public Class AllergiesBLL
        Public Function RetrieveAsDt(ByVal ptNo As String, ByVal maxRows As Integer, ByVal allergyType As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
