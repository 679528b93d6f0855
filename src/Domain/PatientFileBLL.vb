Namespace Cylaza.Sysatro.CAS.Domain
    Public Class PatientFileBLL
        Public Function Loadfile(ByVal ptNo As String, ByVal phySlNo As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
