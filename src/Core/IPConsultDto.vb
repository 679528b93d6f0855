Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Inpatient consultation.</summary>
    Public Class IPConsultDto
        ''' <summary>
        ''' An Integer key; AntenatalBLL takes keys as Long, a widening without loss.
        ''' </summary>
        Public Property OpnKey As Integer
        Public Property IPOthrAdvice As String
    End Class
End Namespace
