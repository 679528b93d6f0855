Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Registered patients.</summary>
    Public Class PatientBLL
        ''' <summary>The patient registered under this number, with the age in years and months, e.g. "36Y 2M" (PtAge).
        ''' The other arguments are passed empty by every caller.</summary>
        Public Function GetPatientById(ByVal PtNo As String, Optional ByVal Arg2 As String = "", Optional ByVal Arg3 As String = "", Optional ByVal Arg4 As String = "", Optional ByVal Arg5 As String = "") As DataTable
            Return GetTable("SELECT p.*, date_part('year', age(p.ptd_dob)) || 'Y ' || date_part('month', age(p.ptd_dob)) || 'M' AS ptage FROM patient p WHERE p.pt_no = @p0", PtNo)
        End Function

        ''' <summary>The patient's admissions (IP_NO, IPD_DATE ...).</summary>
        Public Function GetPatientIPDetails(ByVal PtNo As String) As DataTable
            Return GetTable("SELECT * FROM ipadmission WHERE pt_no = @p0 ORDER BY ipd_date", PtNo)
        End Function
    End Class
End Namespace
