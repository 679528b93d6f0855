Namespace Cylaza.Sysatro.CAS.Domain
    Public Class OpConsultBLL
        Public Function GetAdmissionHistory(ByVal ptNo As String, ByVal visitNo As String, ByVal opIp As String) As DataTable
            Return GetTable("SELECT * FROM admissionhistory WHERE pt_no = @p0 AND visit_no = @p1 AND op_ip = @p2", ptNo, visitNo, opIp)
        End Function

        Public Function GetHeightAndWeightDetails(ByVal visitSlNo As String, ByVal ptNo As String, ByVal doCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetOpConsultation(ByVal opnKey As Long) As OpConsultDto
            Throw New NotImplementedException()
        End Function

        Public Function GetOpConsultation(ByVal visitNo As String, ByVal ptNo As String, ByVal doCode As String, Optional ByVal option1 As String = "N") As OpConsultDto
            Throw New NotImplementedException()
        End Function

        ''' <summary>The images this doctor saved for the patient at this visit (OP visit number or IP number), in the order saved,
        ''' each with its folder (Phy_DESC), file name and description. option1 is 0 at every caller.</summary>
        Public Function GetSavedPatientImages(ByVal ptNo As String, ByVal visitNo As String, ByVal ipNo As String, ByVal doCode As String, ByVal option1 As Integer) As DataTable
            Return GetTable("SELECT * FROM patientimage WHERE pt_no = @p0 AND (vsc_slno = @p1 OR ip_no = @p2) AND do_code = @p3 ORDER BY img_slno", ptNo, visitNo, ipNo, doCode)
        End Function
    End Class
End Namespace
