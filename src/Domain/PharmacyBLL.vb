Namespace Cylaza.Sysatro.CAS.Domain
    Public Class PharmacyBLL
        Public Function GetBilledPrescDetails(ByVal bmcSlNo As String, ByVal option1 As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
