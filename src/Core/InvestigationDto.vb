Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Investigation.</summary>
    Public Class InvestigationDto
        ''' <summary>
        ''' All is the only member, value 0, so it is the enum's default.
        ''' </summary>
        Public Enum InvestigationType
            All
        End Enum
    End Class
End Namespace
