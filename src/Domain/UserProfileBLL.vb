Namespace Cylaza.Sysatro.CAS.Domain
    Public Class UserProfileBLL
        Public Function GetDatatable(ByVal condition As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
