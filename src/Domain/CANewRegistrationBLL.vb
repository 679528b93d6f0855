Namespace Cylaza.Sysatro.CAS.Domain
    Public Class CANewRegistrationBLL
        ''' <summary>The doctors (DO_CODE, DOC_NAME, doc_qual); all when doCode is empty. deptCode is not used: the doctor table holds no department code.</summary>
        Public Function GetDoctors(ByVal doCode As String, ByVal deptCode As String) As DataTable
            Return GetTable("SELECT d.*, d.docname AS doc_name, d.docqualification AS doc_qual FROM doctor d WHERE coalesce(@p0, '') = '' OR d.do_code = @p0 ORDER BY d.do_code", doCode)
        End Function
    End Class
End Namespace
