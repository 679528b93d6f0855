Namespace Cylaza.Sysatro.CAS.Domain
    Public Class IPPrescriptionBLL
        Public Function LoadLastPrescriptions(ByVal ptNo As String, ByVal ipNo As String, ByVal fromDate As String, ByVal toDate As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadMultiDosage(ByVal opnKey As Long, ByVal ipNo As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadPrescription(ByVal opnKey As Long, ByVal ipNo As String, ByVal cvSlNo As String, ByVal trSlNo As String, ByVal itemCode As String, ByVal flag1 As String, ByVal flag2 As String, ByVal flag3 As String, ByVal callFrom As String, ByVal prescType As String, ByVal autoDrugSchedule As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadPreviousPrescription(ByVal ptNo As String, ByVal doCode As String, ByVal opnKey As Long, ByVal ipNo As String, ByVal allRecords As Boolean) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
