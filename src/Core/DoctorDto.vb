Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Doctor details.</summary>
    Public Class DoctorDto
        Public Property DocName As String
        Public Property DocQualification As String
        Public Property Speciality As String
        Public Property DepartmentName As String
        Public Property DocRegNo As String
        Public Property Salutation As String
    End Class
End Namespace
