Namespace Cylaza.Sysatro.CAS.Domain
    Public Class SurgeryRequestBLL
        Public Function GetSurgeryDeclarationDetails(ByVal ptNo As String, ByVal actDate As Date, ByVal doCode As String, ByVal tbSlNo As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetSurgeryDescription(ByVal ptNo As String, ByVal actDate As Date, ByVal doCode As String, ByVal tbSlNo As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetSurgeryDiagnosis(ByVal srSlNo As String, ByVal srCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetSurgeryRequestDetails(ByVal srSlNo As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
