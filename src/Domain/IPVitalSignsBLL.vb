Namespace Cylaza.Sysatro.CAS.Domain
    Public Class IPVitalSignsBLL
        Public Function GetIPPatientVitals(ByVal ipNo As String, ByVal entDate As Date, ByVal fromTime As String, ByVal toTime As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
