Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Requests from one doctor to another (VISITREQUEST).</summary>
    Public Class ReferenceBLL
        ''' <summary>The patient's requests made by this doctor, latest first: the one with this serial (and from this
        ''' module) when given, with the name and department of the doctor asked (DOCTORTONAME, DOCDEPTDESC) and the
        ''' time asked for (VREQTODATE, as text). The date and the two options are passed empty by every caller.</summary>
        Public Function GetReferenceItems(ByVal ptNo As String, ByVal doCode As String, ByVal referenceDate As Date, ByVal option1 As String, ByVal cModule As String, ByVal vrqSlNo As String, ByVal option2 As String) As DataTable
            Return GetTable("SELECT r.vrq_slno, r.pt_no, r.do_code, r.cmodule, r.vreqtodocode, r.vrc_reqtype, r.visitremarks, r.vrd_visitdate, r.replyremark, " &
                            "to_char(r.vreqtodate, 'HH12:MI AM') AS vreqtodate, d.docname AS doctortoname, d.departmentname AS docdeptdesc " &
                            "FROM visitrequest r LEFT JOIN doctor d ON d.do_code = r.vreqtodocode " &
                            "WHERE r.pt_no = @p0 AND r.do_code = @p1 AND (@p2 = '' OR r.vrq_slno::text = @p2) AND (@p3 = '' OR r.cmodule = @p3) " &
                            "ORDER BY r.vrd_visitdate DESC, r.vrq_slno DESC", ptNo, doCode, If(vrqSlNo, ""), If(cModule, ""))
        End Function
    End Class
End Namespace
