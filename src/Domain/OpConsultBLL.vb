Namespace Cylaza.Sysatro.CAS.Domain
    Public Class OpConsultBLL
        ''' <summary>The admission history of the visit (OP) or admission (IP), with the preparing doctor's name (PreParedDoc).</summary>
        Public Function GetAdmissionHistory(ByVal ptNo As String, ByVal visitNo As String, ByVal opIp As String) As DataTable
            Return GetTable("SELECT a.*, d.docname AS prepareddoc FROM admissionhistory a LEFT JOIN doctor d ON d.do_code = a.do_code WHERE a.pt_no = @p0 AND a.visit_no = @p1 AND (coalesce(@p2, '') = '' OR a.op_ip = @p2)", ptNo, visitNo, opIp)
        End Function

        ''' <summary>Height and weight taken at the visit (OPN_HEIGHT, OPN_WEIGHT).</summary>
        Public Function GetHeightAndWeightDetails(ByVal visitSlNo As String, ByVal ptNo As String, ByVal doCode As String) As DataTable
            Return GetTable("SELECT opn_height, opn_weight FROM opheightweight WHERE visitslno = @p0 AND pt_no = @p1 AND do_code = @p2", visitSlNo, ptNo, doCode)
        End Function

        ''' <summary>The outpatient consultation with this key.</summary>
        Public Function GetOpConsultation(ByVal opnKey As Long) As OpConsultDto
            Return ToDto(Of OpConsultDto)(GetTable("SELECT * FROM opconsult WHERE opnkey = @p0::bigint", opnKey))
        End Function

        ''' <summary>The consultation of this visit of the patient (with this doctor, when given); an empty Dto when
        ''' there is none. option1 is "N" for every caller.</summary>
        Public Function GetOpConsultation(ByVal visitNo As String, ByVal ptNo As String, ByVal doCode As String, Optional ByVal option1 As String = "N") As OpConsultDto
            Return ToDto(Of OpConsultDto)(GetTable("SELECT * FROM opconsult WHERE visitslno = @p0 AND patientno = @p1 AND (COALESCE(@p2, '') = '' OR doctorcode = @p2) " &
                                                   "ORDER BY opnkey DESC LIMIT 1", visitNo, ptNo, doCode))
        End Function

        ''' <summary>The images this doctor saved for the patient at this visit (OP visit number or IP number), in the order saved,
        ''' each with its folder (Phy_DESC), file name and description. option1 is 0 at every caller.</summary>
        Public Function GetSavedPatientImages(ByVal ptNo As String, ByVal visitNo As String, ByVal ipNo As String, ByVal doCode As String, ByVal option1 As Integer) As DataTable
            Return GetTable("SELECT * FROM patientimage WHERE pt_no = @p0 AND (vsc_slno = @p1 OR ip_no = @p2) AND do_code = @p3 ORDER BY img_slno", ptNo, visitNo, ipNo, doCode)
        End Function
    End Class
End Namespace
