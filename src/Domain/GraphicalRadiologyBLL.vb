Namespace Cylaza.Sysatro.CAS.Domain
    Public Class GraphicalRadiologyBLL
        Public Function GetSavedData(ByVal ptNo As String, ByVal visitNo As String, ByVal doCode As String, ByVal orderDate As Date) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
