Namespace Cylaza.Sysatro.CAS.Domain
    Public Class BloodBankBLL
        Public Function GetBloodGroups(ByVal bgSlNo As String, ByVal bgCode As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
