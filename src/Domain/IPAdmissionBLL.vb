Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>In-patient admissions (IPADMISSION), with their ward (NSC_DESC) and bed (BDC_NO).</summary>
    Public Class IPAdmissionBLL
        ''' <summary>The patient's admissions; only the one with this IP number when one is given.</summary>
        Public Function Getdata(ByVal ptNo As String, ByVal ipNo As String) As DataTable
            Return GetTable("SELECT * FROM ipadmission WHERE pt_no = @p0 AND (@p1 = '' OR ip_no = @p1) ORDER BY ipd_date", ptNo, If(ipNo, ""))
        End Function
    End Class
End Namespace
