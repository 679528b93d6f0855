Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Infertility records of a visit: the main record, the obstetric history and the semen analyses.
    ''' A visit is the patient's visit serial (VSC_SLNO) and, when given, its consultation key (OPN_KEY);
    ''' an empty doctor code leaves the doctor out of the match.</summary>
    Public Class InfertilityBLL
        Private Const VisitMatch As String = "pt_no = @p0 AND vsc_slno = @p1 AND (COALESCE(@p2, '') = '' OR opn_key::text = @p2) AND (COALESCE(@p3, '') = '' OR do_code = @p3)"

        ''' <summary>The infertility record of the visit.</summary>
        Public Function GetInfertilityData(ByVal ptNo As String, ByVal visitNo As String, ByVal opnKey As String, ByVal doCode As String) As DataTable
            Return GetTable("SELECT * FROM infertility WHERE " & VisitMatch, ptNo, visitNo, opnKey, doCode)
        End Function

        ''' <summary>The patient's infertility records of visits from fromDate to toDate, oldest first;
        ''' an empty date (Nothing) leaves that bound open.</summary>
        Public Function GetInfertilityDatabyDate(ByVal ptNo As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal doCode As String) As DataTable
            Return GetTable("SELECT * FROM infertility WHERE pt_no = @p0 AND (@p1::date IS NULL OR vsd_date >= @p1::date) AND (@p2::date IS NULL OR vsd_date <= @p2::date) " &
                            "AND (COALESCE(@p3, '') = '' OR do_code = @p3) ORDER BY vsd_date, opn_key",
                            ptNo, fromDate, toDate, doCode)
        End Function

        ''' <summary>The obstetric history (previous pregnancies) entered at the visit, in serial order.</summary>
        Public Function GetObst_Data(ByVal ptNo As String, ByVal visitNo As String, ByVal opnKey As String, ByVal doCode As String) As DataTable
            Return GetTable("SELECT * FROM infertilityobst WHERE " & VisitMatch & " ORDER BY obst_slno", ptNo, visitNo, opnKey, doCode)
        End Function

        ''' <summary>The semen analyses entered at the visit, in serial order.</summary>
        Public Function GetSemen_Data(ByVal ptNo As String, ByVal visitNo As String, ByVal opnKey As String, ByVal doCode As String) As DataTable
            Return GetTable("SELECT * FROM infertilitysemen WHERE " & VisitMatch & " ORDER BY isn_slno", ptNo, visitNo, opnKey, doCode)
        End Function
    End Class
End Namespace
