Namespace Cylaza.Sysatro.CAS.Core
    Public Class EMRItemDto
        ''' <summary>
        ''' With no values given, Days is 0 and Years is 4, in declaration order.
        ''' </summary>
        Public Enum PeriodTypes
            Days
            Weeks
            Hours
            Months
            Years
        End Enum
    End Class
End Namespace
