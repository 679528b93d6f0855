Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Inpatients' clinical summaries and surgeries, as the pre-discharge summary shows them.</summary>
    Public Class ClinicalSummaryBLL
        ''' <summary>The summary's sections in order: caption (DTC_DISPLAYDESC) and the summary column it shows (DTC_PREDISDBCOULMNNAME).</summary>
        Public Function ClinicalSummaryTemplate() As DataTable
            Return GetTable("SELECT * FROM clinicalsummarytemplate ORDER BY dtc_slno")
        End Function

        ''' <summary>The doctor's latest clinical summary of the admission (the one numbered slNo when given).</summary>
        Public Function GetClinicalSummary(ByVal ipNo As String, ByVal doCode As String, ByVal ptNo As String, ByVal slNo As String, ByVal opnKey As Long) As DataTable
            Return GetTable("SELECT * FROM clinicalsummary WHERE ip_no = @p0 AND do_code = @p1 AND pt_no = @p2 AND (coalesce(@p3, '') = '' OR cs_slno = @p3) ORDER BY entry_date DESC LIMIT 1",
                            ipNo, doCode, ptNo, slNo)
        End Function

        ''' <summary>The surgeries of the admission by this doctor, in date order (the one numbered otSlNo when given).</summary>
        Public Function GetSurgeryDetails(ByVal ipNo As String, ByVal ptNo As String, ByVal doCode As String, ByVal otSlNo As String, ByVal otDate As Date) As DataTable
            Return GetTable("SELECT * FROM otsurgery WHERE ip_no = @p0 AND pt_no = @p1 AND do_code = @p2 AND (coalesce(@p3, '') = '' OR ot_slno = @p3) ORDER BY ot_date",
                            ipNo, ptNo, doCode, otSlNo)
        End Function
    End Class
End Namespace
