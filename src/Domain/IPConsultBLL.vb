Namespace Cylaza.Sysatro.CAS.Domain
    Public Class IPConsultBLL
        Public Function GetIPConsultation(ByVal ipNo As String, ByVal ptNo As String, ByVal doCode As String, ByVal entryDate As Date, ByVal cvSlNo As String, ByVal trSlNo As String, ByVal entDate As Date) As IPConsultDto
            Throw New NotImplementedException()
        End Function

        Public Function Get_IPAdmissDetails(ByVal ipNo As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
