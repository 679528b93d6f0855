Namespace Cylaza.Sysatro.CAS.Domain
    Public Class ImmunizationBLL
        Public Function LoadImmunization(ByVal ptNo As String, ByVal vaccineType As String, ByVal optionalVaccine As Boolean, ByVal printSelected As Boolean, Optional ByVal mode As String = "") As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
