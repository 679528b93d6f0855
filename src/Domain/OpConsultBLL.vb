Namespace Cylaza.Sysatro.CAS.Domain
    Public Class OpConsultBLL
        Public Function GetAdmissionHistory(ByVal ptNo As String, ByVal visitNo As String, ByVal opIp As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetHeightAndWeightDetails(ByVal visitSlNo As String, ByVal ptNo As String, ByVal doCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetOpConsultation(ByVal opnKey As Long) As OpConsultDto
            Throw New NotImplementedException()
        End Function

        ''' <summary>The consultation of this visit of the patient (with this doctor, when given); an empty Dto when
        ''' there is none. option1 is "N" for every caller.</summary>
        Public Function GetOpConsultation(ByVal visitNo As String, ByVal ptNo As String, ByVal doCode As String, Optional ByVal option1 As String = "N") As OpConsultDto
            Return ToDto(Of OpConsultDto)(GetTable("SELECT * FROM opconsult WHERE visitslno = @p0 AND patientno = @p1 AND (COALESCE(@p2, '') = '' OR doctorcode = @p2) " &
                                                   "ORDER BY opnkey DESC LIMIT 1", visitNo, ptNo, doCode))
        End Function

        Public Function GetSavedPatientImages(ByVal ptNo As String, ByVal visitNo As String, ByVal ipNo As String, ByVal doCode As String, ByVal option1 As Integer) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
