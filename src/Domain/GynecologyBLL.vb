Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Gynecology records of a patient's visits, and the marital status names.</summary>
    Public Class GynecologyBLL
        ''' <summary>The gynecology record of the visit (visit serial and, when given, consultation key and doctor).</summary>
        Public Function GetGynacData(ByVal ptNo As String, ByVal visitNo As String, ByVal opnKey As String, ByVal doCode As String) As DataTable
            Return GetTable("SELECT * FROM gynecology WHERE pt_no = @p0 AND vsc_slno = @p1 AND (COALESCE(@p2, '') = '' OR opn_key::text = @p2) " &
                            "AND (COALESCE(@p3, '') = '' OR do_code = @p3)", ptNo, visitNo, opnKey, doCode)
        End Function

        ''' <summary>The patient's gynecology records of visits from fromDate to toDate, oldest first;
        ''' an empty date (Nothing) leaves that bound open.</summary>
        Public Function GetGynacDataByDate(ByVal ptNo As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal doCode As String) As DataTable
            Return GetTable("SELECT * FROM gynecology WHERE pt_no = @p0 AND (@p1::date IS NULL OR vsd_date >= @p1::date) AND (@p2::date IS NULL OR vsd_date <= @p2::date) " &
                            "AND (COALESCE(@p3, '') = '' OR do_code = @p3) ORDER BY vsd_date, opn_key",
                            ptNo, fromDate, toDate, doCode)
        End Function

        ''' <summary>The name of the marital status with this code; DBNull when there is none.</summary>
        Public Function GetMarritalstatus(ByVal msCode As String) As Object
            Dim dt As DataTable = GetTable("SELECT msc_desc FROM maritalstatus WHERE ms_code = @p0", msCode)
            Return If(dt.Rows.Count > 0, dt.Rows(0)(0), DBNull.Value)
        End Function
    End Class
End Namespace
