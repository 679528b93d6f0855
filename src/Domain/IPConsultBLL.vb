Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Inpatient consultations and admissions.</summary>
    Public Class IPConsultBLL
        ''' <summary>The doctor's latest consultation of this admission up to the entry date; with a consultation date
        ''' (entDate, none when empty), the latest of that day; with cvSlNo / trSlNo, only that one.</summary>
        Public Function GetIPConsultation(ByVal ipNo As String, ByVal ptNo As String, ByVal doCode As String, ByVal entryDate As Date, ByVal cvSlNo As String, ByVal trSlNo As String, ByVal entDate As Date) As IPConsultDto
            Return ToDto(Of IPConsultDto)(GetTable("SELECT c.*, c.opn_key AS opnkey FROM ipconsult c WHERE c.ip_no = @p0 AND c.pt_no = @p1 AND c.do_code = @p2 AND c.entry_date <= @p3::timestamp " &
                                                   "AND (coalesce(@p4, '') = '' OR c.cv_slno = @p4) AND (coalesce(@p5, '') = '' OR c.tr_slno = @p5) " &
                                                   "AND (@p6::date IS NULL OR c.entry_date::date = @p6::date) ORDER BY c.entry_date DESC LIMIT 1",
                                                   ipNo, ptNo, doCode, entryDate, cvSlNo, trSlNo, entDate))
        End Function

        ''' <summary>The admission with this IP number (IPD_DATE, the admission date).</summary>
        Public Function Get_IPAdmissDetails(ByVal ipNo As String) As DataTable
            Return GetTable("SELECT * FROM ipadmission WHERE ip_no = @p0", ipNo)
        End Function
    End Class
End Namespace
