Namespace Cylaza.Sysatro.CAS.Domain
    Public Class InfertilityBLL
        Public Function GetInfertilityData(ByVal ptNo As String, ByVal visitNo As String, ByVal opnKey As String, ByVal doCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetInfertilityDatabyDate(ByVal ptNo As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal doCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetObst_Data(ByVal ptNo As String, ByVal visitNo As String, ByVal opnKey As String, ByVal doCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetSemen_Data(ByVal ptNo As String, ByVal visitNo As String, ByVal opnKey As String, ByVal doCode As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
