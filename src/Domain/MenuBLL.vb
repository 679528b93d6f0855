Namespace Cylaza.Sysatro.CAS.Domain
    Public Class MenuBLL
        Public Function GetUserMenuData(ByVal hoCode As String, ByVal userCode As String, ByVal userName As String, ByVal source As String, ByVal menuType As String, ByVal option1 As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
