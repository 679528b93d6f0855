Namespace Cylaza.Sysatro.CAS.Domain
    Public Class PortalUserBLL
        Public Function GetMobAppSettings(ByVal appName As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetPortalSettings(ByVal hoCode As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
