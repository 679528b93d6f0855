Namespace Cylaza.Sysatro.CAS.Domain
    Public Class CANewRegistrationBLL
        Public Function GetDoctors(ByVal doCode As String, ByVal deptCode As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
