Namespace Cylaza.Sysatro.CAS.Domain
    Public Class OperationNotesBLL
        Public Function GetAnaesthesiaRecord(ByVal ptNo As String, ByVal anCode As String, ByVal doCode As String, ByVal ipNo As String, ByVal visitNo As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetAnaesthesiaRecordDetails(ByVal detailType As String, ByVal anCode As Long) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetAnasthesiaMonitoring(ByVal anCode As Long, ByVal option1 As Integer) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
