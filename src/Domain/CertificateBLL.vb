Namespace Cylaza.Sysatro.CAS.Domain
    Public Class CertificateBLL
        ''' <summary>The certificate with this id: TemplateName, Certificate (its HTML), ShowSignature, DoctorCode.</summary>
        Public Function LoadCertificate(ByVal certId As String) As DataTable
            Return GetTable("SELECT * FROM certificate WHERE cert_id = @p0", certId)
        End Function
    End Class
End Namespace
