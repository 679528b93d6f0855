Namespace Cylaza.Sysatro.CAS.Domain
    Public Class IPDischargeBLL
        Public Function GetDischargeMedicines(ByVal ipNo As String, ByVal ptNo As String, ByVal dsSlNo As Long, ByVal status As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetDischargeMedicineMultiDosageDt(ByVal ipNo As String, ByVal dsSlNo As Long, ByVal itemCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadOtherAdvice(ByVal ipNo As String, ByVal dsSlNo As Long) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetIpDischargeSummaryDt(ByVal ipNo As String, ByVal ptNo As String, ByVal dsSlNo As Long, ByVal cvSlNo As String, ByVal trSlNo As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadDischargeDiagnosis(ByVal ptNo As String, ByVal dsSlNo As Long, ByVal status As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
