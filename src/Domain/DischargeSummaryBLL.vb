Namespace Cylaza.Sysatro.CAS.Domain
    Public Class DischargeSummaryBLL
        Public Function GetDischargeSummary(ByVal ipNo As String, ByVal cvSlNo As String, ByVal trSlNo As String, ByVal status As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function Loadfile(ByVal ptNo As String, ByVal dsSlNo As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
