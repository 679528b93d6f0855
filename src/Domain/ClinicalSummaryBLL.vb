Namespace Cylaza.Sysatro.CAS.Domain
    Public Class ClinicalSummaryBLL
        Public Function ClinicalSummaryTemplate() As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetClinicalSummary(ByVal ipNo As String, ByVal doCode As String, ByVal ptNo As String, ByVal slNo As String, ByVal opnKey As Long) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetSurgeryDetails(ByVal ipNo As String, ByVal ptNo As String, ByVal doCode As String, ByVal otSlNo As String, ByVal otDate As Date) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
