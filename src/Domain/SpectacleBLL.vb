Namespace Cylaza.Sysatro.CAS.Domain
    Public Class SpectacleBLL
        Public Function GetSpectaclePrescriptionforprint(ByVal ptNo As String, ByVal vscSlNo As String, ByVal doCode As String, ByVal eyeCode As Long) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
