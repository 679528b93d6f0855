Namespace Cylaza.Sysatro.CAS.Domain
    Public Class AllergiesBLL
        Public Function RetrieveAsDt(ByVal ptNo As String, ByVal maxRows As Integer, ByVal allergyType As String) As DataTable
            Return GetTable("SELECT * FROM allergies WHERE pt_no = @p0 AND al_type = @p2 ORDER BY al_slno LIMIT @p1", ptNo, maxRows, allergyType)
        End Function
    End Class
End Namespace
