Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Doctor details.</summary>
    Public Class DoctorDto
        ' A new Dto holds "" in its text properties, as the other Dtos read from a table do.
        Public Property DocName As String = ""
        Public Property DocQualification As String = ""
        Public Property Speciality As String = ""
        Public Property DepartmentName As String = ""
        Public Property DocRegNo As String = ""
        Public Property Salutation As String = ""
    End Class
End Namespace
