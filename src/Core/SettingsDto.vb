Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>
    ''' Declares no members, so it carries no settings of its own.
    ''' </summary>
    Public Class SettingsDto
    End Class
End Namespace
