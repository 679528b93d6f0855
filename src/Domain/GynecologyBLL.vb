Namespace Cylaza.Sysatro.CAS.Domain
    Public Class GynecologyBLL
        Public Function GetGynacData(ByVal ptNo As String, ByVal visitNo As String, ByVal opnKey As String, ByVal doCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetGynacDataByDate(ByVal ptNo As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal doCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetMarritalstatus(ByVal msCode As String) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
