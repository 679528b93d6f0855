Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Files (scanned documents, images) kept for a patient.</summary>
    Public Class PatientFileBLL
        ''' <summary>The patient's files of this physical file (PFILEID, FTPFILENAME, DESCRIPTION, DOCDATE).</summary>
        Public Function Loadfile(ByVal ptNo As String, ByVal phySlNo As String) As DataTable
            Return GetTable("SELECT * FROM patientfile WHERE pt_no = @p0 AND physlno = @p1 ORDER BY pfileid", ptNo, phySlNo)
        End Function
    End Class
End Namespace
