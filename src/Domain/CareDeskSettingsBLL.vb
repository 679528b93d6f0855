Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Care desk settings of a hospital.</summary>
    Public Class CareDeskSettingsBLL
        Public Function GetCareDeskSettings(ByVal hoCode As String) As CareDeskSettingsDto
            ' Only the first matching row is mapped; with no row for the code, ToDto returns a new
            ' Dto whose text properties hold "" instead of Nothing.
            Return ToDto(Of CareDeskSettingsDto)(GetTable("SELECT * FROM caredesksettings WHERE mh_code = @p0", hoCode))
        End Function
    End Class
End Namespace
