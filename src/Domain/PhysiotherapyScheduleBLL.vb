Namespace Cylaza.Sysatro.CAS.Domain
    Public Class PhysiotherapyScheduleBLL
        Public Function PhysioProcedurePrintOPIP(ByVal ptNo As String, ByVal physioCode As String, ByVal visitNo As String, ByVal doCode As String, ByVal opIp As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function PhysiodetailsPrint(ByVal ptNo As String, ByVal physioCode As String, ByVal opIp As String, ByVal visitNo As String, ByVal doCode As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
