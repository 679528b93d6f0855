Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Hospital-wide and per-doctor settings.</summary>
    Public Class SettingsBLL
        ''' <summary>The settings of the signed-in user's hospital (Session("HoCode")).</summary>
        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' The hospital code is read from the current request's session, so this works only
            ' during an HTTP request that has session state.
            Return ToDto(Of HospitalSettingsDto)(GetTable("SELECT * FROM hospitalsettings WHERE mh_code = @p0", HttpContext.Current.Session("HoCode")))
        End Function

        ''' <summary>
        ''' Gets the settings of this doctor by DO_CODE. Unlike GetHospitalSettings, the caller
        ''' passes the key instead of it coming from the session.
        ''' </summary>
        Public Function GetDoctorSettings(ByVal DoCode As String) As DoctorSettingsDto
            Return ToDto(Of DoctorSettingsDto)(GetTable("SELECT * FROM doctorsettings WHERE do_code = @p0", DoCode))
        End Function
    End Class
End Namespace
