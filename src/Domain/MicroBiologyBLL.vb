Namespace Cylaza.Sysatro.CAS.Domain
    Public Class MicroBiologyBLL
        Public Function GetSpecimens(ByVal pdCode As String, ByVal ptNo As String, ByVal ipNo As String, ByVal prSlNo As String, ByVal visitNo As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
