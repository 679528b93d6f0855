Namespace Cylaza.Sysatro.CAS.Domain
    Public Class IPInvestigationBLL
        Public Function LoadInvestigations(ByVal opnKey As Long, Optional ByVal ptNo As String = "", Optional ByVal ipNo As String = "", Optional ByVal fromDate As String = "", Optional ByVal toDate As String = "", Optional ByVal doCode As String = "") As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
