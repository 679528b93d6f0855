Namespace Cylaza.Sysatro.CAS.Domain
    Public Class ReferenceBLL
        Public Function GetReferenceItems(ByVal ptNo As String, ByVal doCode As String, ByVal referenceDate As Date, ByVal option1 As String, ByVal cModule As String, ByVal vrqSlNo As String, ByVal option2 As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
