Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Microbiology requests (MICROREQUEST) and their specimens (MICROSPECIMEN).</summary>
    Public Class MicroBiologyBLL
        ''' <summary>The patient's microbiology requests, one row per specimen (a plain one in SPECIMENTYPE/DESCRIPTION or a
        ''' special one in SPECIALTYPE/SPECIALDESC) with the request's fields; narrowed by each of request code, IP number,
        ''' request serial and visit number that is given.</summary>
        Public Function GetSpecimens(ByVal pdCode As String, ByVal ptNo As String, ByVal ipNo As String, ByVal prSlNo As String, ByVal visitNo As String) As DataTable
            Return GetTable("SELECT m.*, s.specimentype, s.description, s.specialtype, s.specialdesc, s.pmc_remarks " &
                            "FROM microrequest m LEFT JOIN microspecimen s ON s.pr_slno = m.pr_slno " &
                            "WHERE m.pt_no = @p1 AND (@p0 = '' OR m.pd_code = @p0) AND (@p2 = '' OR m.ip_no = @p2) " &
                            "AND (@p3 = '' OR m.pr_slno::text = @p3) AND (@p4 = '' OR m.visit_no = @p4) " &
                            "ORDER BY m.pr_slno, s.specimentype, s.specialtype, s.sl_no", If(pdCode, ""), ptNo, If(ipNo, ""), If(prSlNo, ""), If(visitNo, ""))
        End Function
    End Class
End Namespace
