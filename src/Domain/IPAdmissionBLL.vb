Namespace Cylaza.Sysatro.CAS.Domain
    Public Class IPAdmissionBLL
        Public Function Getdata(ByVal ptNo As String, ByVal ipNo As String) As DataTable
            Return GetTable("SELECT * FROM ipadmission WHERE pt_no = @p0 AND (@p1 = '' OR ip_no = @p1)", ptNo, ipNo)
        End Function
    End Class
End Namespace
