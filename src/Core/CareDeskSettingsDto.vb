Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Care desk settings.</summary>
    Public Class CareDeskSettingsDto
    End Class
End Namespace
