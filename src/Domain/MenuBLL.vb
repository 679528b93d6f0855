Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>The menu rights given to users.</summary>
    Public Class MenuBLL
        ''' <summary>The menu items (CMENU_UNIQUEID) granted to this user at this hospital.</summary>
        Public Function GetUserMenuData(ByVal hoCode As String, ByVal userCode As String, ByVal userName As String, ByVal source As String, ByVal menuType As String, ByVal option1 As String) As DataTable
            Return GetTable("SELECT cmenu_uniqueid FROM usermenu WHERE mh_code = @p0 AND usc_code = @p1", hoCode, userCode)
        End Function
    End Class
End Namespace
