Namespace Cylaza.Sysatro.CAS.Domain
    Public Class DiagnosisBLL
        ''' <summary>The patient's diagnoses of the consultation (ICD_CODE, ICD_DESC, ICD_LEVEL 1 principal / 2 secondary, ICD_TYPE);
        ''' a code or type given narrows them to it.</summary>
        Public Function LoadDiagnosis(ByVal ptNo As String, ByVal opnKey As Long, Optional ByVal icdCode As String = "", Optional ByVal diagType As String = "") As DataTable
            Return GetTable("SELECT * FROM diagnosis WHERE pt_no = @p0 AND opn_key = @p1 AND (@p2 = '' OR icd_code = @p2) AND (@p3 = '' OR icd_type::text = @p3) ORDER BY icd_level, dg_slno", ptNo, opnKey, icdCode, diagType)
        End Function
    End Class
End Namespace
