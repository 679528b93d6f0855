Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Hospital-wide settings.</summary>
    Public Class HospitalSettingsDto
        Public Property WebImagePath As String
        ''' <summary>
        ''' CareDeskBLL.GetEmergencyPhno reads the hospitalsettings column emergencyphonenumber as
        ''' PHNO; its left join gives DBNull there when the hospital has no settings row.
        ''' </summary>
        Public Property EmergencyPhoneNumber As String
        Public Property AutoDrugSChedule As String
        Public Property DefaultUnitOfTemp As String
        Public Property DisplayBiopsyInfo As String
        Public Property CheckMedGen As Boolean
        Public Property chkGenericnameonly As Boolean
    End Class
End Namespace
