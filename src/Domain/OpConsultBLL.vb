Namespace Cylaza.Sysatro.CAS.Domain
    Public Class OpConsultBLL
        Public Function GetAdmissionHistory(ByVal ptNo As String, ByVal visitNo As String, ByVal opIp As String) As DataTable
            Throw New NotImplementedException()
        End Function

        ''' <summary>Height and weight taken at the visit (OPN_HEIGHT, OPN_WEIGHT).</summary>
        Public Function GetHeightAndWeightDetails(ByVal visitSlNo As String, ByVal ptNo As String, ByVal doCode As String) As DataTable
            Return GetTable("SELECT opn_height, opn_weight FROM opheightweight WHERE visitslno = @p0 AND pt_no = @p1 AND do_code = @p2", visitSlNo, ptNo, doCode)
        End Function

        ''' <summary>The consultation with this key, or an empty one.</summary>
        Public Function GetOpConsultation(ByVal opnKey As Long) As OpConsultDto
            Return ToDto(Of OpConsultDto)(GetTable("SELECT * FROM opconsult WHERE opnkey = @p0", opnKey))
        End Function

        ''' <summary>The patient's consultation with the doctor at this visit, or an empty one.</summary>
        Public Function GetOpConsultation(ByVal visitNo As String, ByVal ptNo As String, ByVal doCode As String, Optional ByVal option1 As String = "N") As OpConsultDto
            Return ToDto(Of OpConsultDto)(GetTable("SELECT * FROM opconsult WHERE visitslno = @p0 AND patientno = @p1 AND doctorcode = @p2 ORDER BY opnkey DESC LIMIT 1", visitNo, ptNo, doCode))
        End Function

        Public Function GetSavedPatientImages(ByVal ptNo As String, ByVal visitNo As String, ByVal ipNo As String, ByVal doCode As String, ByVal option1 As Integer) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
