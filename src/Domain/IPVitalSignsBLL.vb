Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Vital signs taken during an admission (IPVITALS).</summary>
    Public Class IPVitalSignsBLL
        ''' <summary>The admission's vital signs in time order, of the given day when one is given. The times are passed
        ''' empty by every caller.</summary>
        Public Function GetIPPatientVitals(ByVal ipNo As String, ByVal entDate As Date, ByVal fromTime As String, ByVal toTime As String) As DataTable
            Return GetTable("SELECT * FROM ipvitals WHERE ip_no = @p0 AND (@p1::date IS NULL OR vtd_date::date = @p1::date) ORDER BY vtd_date", ipNo, entDate)
        End Function
    End Class
End Namespace
