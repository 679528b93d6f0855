Namespace Cylaza.Sysatro.CAS.Domain
    Public Class DischargeSummaryBLL
        Public Function GetDischargeSummary(ByVal ipNo As String, ByVal cvSlNo As String, ByVal trSlNo As String, ByVal status As String) As DataTable
            Throw New NotImplementedException()
        End Function

        ''' <summary>The patient's files attached to this discharge summary (PFILEID, FTPFILENAME, DESCRIPTION, DOCDATE).</summary>
        Public Function Loadfile(ByVal ptNo As String, ByVal dsSlNo As String) As DataTable
            Return GetTable("SELECT * FROM patientfile WHERE pt_no = @p0 AND ds_slno = @p1 ORDER BY pfileid", ptNo, dsSlNo)
        End Function
    End Class
End Namespace
