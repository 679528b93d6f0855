Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Investigations ordered for inpatients.</summary>
    Public Class IPInvestigationBLL
        ''' <summary>The doctor's investigation orders (Type, PROCNAME, Description, ReqDate): those of the consultation
        ''' opnKey, or, with an IP number, those of the admission requested from fromDate to toDate (dd/MM/yyyy).</summary>
        Public Function LoadInvestigations(ByVal opnKey As Long, Optional ByVal ptNo As String = "", Optional ByVal ipNo As String = "", Optional ByVal fromDate As String = "", Optional ByVal toDate As String = "", Optional ByVal doCode As String = "") As DataTable
            Return GetTable("SELECT * FROM ipinvestigation WHERE do_code = @p0 AND (coalesce(@p1, '') = '' OR pt_no = @p1) AND CASE WHEN coalesce(@p2, '') = '' THEN opn_key = @p3::int " &
                            "ELSE ip_no = @p2 AND reqdate::date BETWEEN to_date(@p4, 'DD/MM/YYYY') AND to_date(@p5, 'DD/MM/YYYY') END",
                            doCode, ptNo, ipNo, opnKey, fromDate, toDate)
        End Function
    End Class
End Namespace
