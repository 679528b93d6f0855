Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Medicines prescribed for inpatients, and their per-dose schedules.</summary>
    Public Class IPPrescriptionBLL
        ''' <summary>The admission's prescriptions written from fromDate to toDate (dd/MM/yyyy).</summary>
        Public Function LoadLastPrescriptions(ByVal ptNo As String, ByVal ipNo As String, ByVal fromDate As String, ByVal toDate As String) As DataTable
            Return GetTable("SELECT * FROM ipprescription WHERE pt_no = @p0 AND ip_no = @p1 AND prescdate::date BETWEEN to_date(@p2, 'DD/MM/YYYY') AND to_date(@p3, 'DD/MM/YYYY') ORDER BY prescdate",
                            ptNo, ipNo, fromDate, toDate)
        End Function

        ''' <summary>The admission's dose lines (of the consultation opnKey, all when 0). The page reads columns
        ''' 7, 3 and 5 by position: dose time, dose, unit.</summary>
        Public Function LoadMultiDosage(ByVal opnKey As Long, ByVal ipNo As String) As DataTable
            Return GetTable("SELECT md_slno, ip_no, itemcode, dose, opn_key, uom, remarks, dosetime FROM ipprescriptiondose " &
                            "WHERE ip_no = @p0 AND (@p1::int = 0 OR opn_key = @p1::int) ORDER BY md_slno", ipNo, opnKey)
        End Function

        ''' <summary>The prescriptions of the consultation opnKey (any when 0) and of the admission ipNo (any when empty),
        ''' of one item and one prescription type when given.</summary>
        Public Function LoadPrescription(ByVal opnKey As Long, ByVal ipNo As String, ByVal cvSlNo As String, ByVal trSlNo As String, ByVal itemCode As String, ByVal flag1 As String, ByVal flag2 As String, ByVal flag3 As String, ByVal callFrom As String, ByVal prescType As String, ByVal autoDrugSchedule As String) As DataTable
            Return GetTable("SELECT * FROM ipprescription WHERE (@p0::int = 0 OR opn_key = @p0::int) AND (coalesce(@p1, '') = '' OR ip_no = @p1) " &
                            "AND (coalesce(@p2, '') = '' OR itemcode = @p2) AND (coalesce(@p3, '') = '' OR presctype = @p3) ORDER BY prescdate",
                            opnKey, ipNo, itemCode, prescType)
        End Function

        ''' <summary>The prescriptions of the doctor's latest consultation of this admission other than opnKey
        ''' (all of the admission's with allRecords).</summary>
        Public Function LoadPreviousPrescription(ByVal ptNo As String, ByVal doCode As String, ByVal opnKey As Long, ByVal ipNo As String, ByVal allRecords As Boolean) As DataTable
            Return GetTable("SELECT * FROM ipprescription p WHERE p.pt_no = @p0 AND p.do_code = @p1 AND p.ip_no = @p2 AND p.opn_key <> @p3::int " &
                            "AND (@p4::boolean OR p.opn_key = (SELECT max(q.opn_key) FROM ipprescription q WHERE q.pt_no = @p0 AND q.do_code = @p1 AND q.ip_no = @p2 AND q.opn_key <> @p3::int)) ORDER BY p.prescdate",
                            ptNo, doCode, ipNo, opnKey, allRecords)
        End Function
    End Class
End Namespace
