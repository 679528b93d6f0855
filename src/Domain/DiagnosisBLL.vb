Namespace Cylaza.Sysatro.CAS.Domain
    Public Class DiagnosisBLL
        Public Function LoadDiagnosis(ByVal ptNo As String, ByVal opnKey As Long, Optional ByVal icdCode As String = "", Optional ByVal diagType As String = "") As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
