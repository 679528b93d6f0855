Namespace Cylaza.Sysatro.CAS.Domain
    Public Class UserProfileBLL
        ''' <summary>The users (alias A: US_CODE, UserShortName) the caller's condition selects.</summary>
        Public Function GetDatatable(ByVal condition As String) As DataTable
            Return GetTable("SELECT A.* FROM (SELECT u.*, u.usc_code AS us_code, u.usc_name AS usershortname FROM users u) A WHERE " & condition)
        End Function
    End Class
End Namespace
