Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Vital signs taken at out-patient visits (OPVITALS).</summary>
    Public Class VitalsBLL
        ''' <summary>The patient's latest vital signs, at most Count, of the given visit and day when given. The option
        ''' is passed "N" by every caller.</summary>
        Public Function RetrieveByVisitDate(ByVal ptNo As String, ByVal count As Integer, ByVal visitDate As Date, ByVal visitNo As String, ByVal option1 As String) As DataTable
            Return GetTable("SELECT * FROM opvitals WHERE pt_no = @p0 AND (@p2 = '' OR visit_no = @p2) " &
                            "AND (@p3::date IS NULL OR ent_date::date = @p3::date) ORDER BY ent_date DESC LIMIT @p1", ptNo, count, If(visitNo, ""), visitDate)
        End Function
    End Class
End Namespace
