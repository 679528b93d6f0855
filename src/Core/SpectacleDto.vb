Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Spectacle prescription.</summary>
    Public Class SpectacleDto
    End Class
End Namespace
