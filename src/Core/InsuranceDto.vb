Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Patient insurance.</summary>
    Public Class InsuranceDto
        ''' <summary>
        ''' No initializers here, so an unset property holds Nothing, not "" as in DoctorDto.
        ''' </summary>
        Public Property InsuranceName As String
        Public Property InsuranceMemberID As String
        Public Property PolicyNumber As String
    End Class
End Namespace
