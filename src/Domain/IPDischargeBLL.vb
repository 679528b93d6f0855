Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>What a discharge summary holds: medicines, their dose schedules, other advice and diagnoses.</summary>
    Public Class IPDischargeBLL
        ''' <summary>The discharge medicines of the summary, in order of prescription.</summary>
        Public Function GetDischargeMedicines(ByVal ipNo As String, ByVal ptNo As String, ByVal dsSlNo As Long, ByVal status As String) As DataTable
            Return GetTable("SELECT * FROM dischargemedicine WHERE ip_no = @p0 AND pt_no = @p1 AND ds_slno = @p2::bigint ORDER BY coalesce(meddate, prescdate), dm_slno",
                            ipNo, ptNo, dsSlNo)
        End Function

        ''' <summary>The dose lines of one discharge medicine.</summary>
        Public Function GetDischargeMedicineMultiDosageDt(ByVal ipNo As String, ByVal dsSlNo As Long, ByVal itemCode As String) As DataTable
            Return GetTable("SELECT * FROM dischargemedicinedose WHERE ip_no = @p0 AND ds_slno = @p1::bigint AND itemcode = @p2 ORDER BY dmd_slno", ipNo, dsSlNo, itemCode)
        End Function

        ''' <summary>The summary's other advice, item by item.</summary>
        Public Function LoadOtherAdvice(ByVal ipNo As String, ByVal dsSlNo As Long) As DataTable
            Return GetTable("SELECT * FROM dischargeotheradvice WHERE ip_no = @p0 AND ds_slno = @p1::bigint ORDER BY othitemslno", ipNo, dsSlNo)
        End Function

        ''' <summary>The discharge summary itself (OthAdvice).</summary>
        Public Function GetIpDischargeSummaryDt(ByVal ipNo As String, ByVal ptNo As String, ByVal dsSlNo As Long, ByVal cvSlNo As String, ByVal trSlNo As String) As DataTable
            Return GetTable("SELECT * FROM dischargesummary WHERE ip_no = @p0 AND pt_no = @p1 AND ds_slno = @p2::bigint", ipNo, ptNo, dsSlNo)
        End Function

        ''' <summary>The summary's diagnoses: PRIMARY (1 principal, 2 secondary), ODN_REPORT, ICD_CODE, ICC_DESC.</summary>
        Public Function LoadDischargeDiagnosis(ByVal ptNo As String, ByVal dsSlNo As Long, ByVal status As String) As DataTable
            Return GetTable("SELECT d.*, d.diag_primary AS ""PRIMARY"" FROM dischargediagnosis d WHERE d.pt_no = @p0 AND d.ds_slno = @p1::bigint ORDER BY d.dd_slno", ptNo, dsSlNo)
        End Function
    End Class
End Namespace
