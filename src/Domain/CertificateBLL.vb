Namespace Cylaza.Sysatro.CAS.Domain
    Public Class CertificateBLL
        Public Function LoadCertificate(ByVal certId As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
