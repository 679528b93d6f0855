Namespace Cylaza.Sysatro.CAS.Domain
    Public Class DischargeSummaryBLL
        ''' <summary>The admission's latest discharge summary (DS_SLNO), of this visit / treatment when given.</summary>
        Public Function GetDischargeSummary(ByVal ipNo As String, ByVal cvSlNo As String, ByVal trSlNo As String, ByVal status As String) As DataTable
            Return GetTable("SELECT * FROM dischargesummary WHERE ip_no = @p0 AND (coalesce(@p1, '') = '' OR cv_slno = @p1) AND (coalesce(@p2, '') = '' OR tr_slno = @p2) ORDER BY ds_slno DESC LIMIT 1",
                            ipNo, cvSlNo, trSlNo)
        End Function

        ''' <summary>The patient's files attached to this discharge summary (PFILEID, FTPFILENAME, DESCRIPTION, DOCDATE).</summary>
        Public Function Loadfile(ByVal ptNo As String, ByVal dsSlNo As String) As DataTable
            Return GetTable("SELECT * FROM patientfile WHERE pt_no = @p0 AND ds_slno = @p1 ORDER BY pfileid", ptNo, dsSlNo)
        End Function
    End Class
End Namespace
