Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Per-doctor print settings.</summary>
    Public Class DoctorSettingsDto
        ''' <summary>
        ''' Unlike DoctorDto, these text settings have no initializer, so an unset one holds Nothing
        ''' rather than "".
        ''' </summary>
        Public Property DrConsultType As String
        Public Property DirectOPDNumber As String
        Public Property HidePrescHospitalHead As String
        Public Property EnableTextSelection As Boolean
        Public Property DefaultDocLabel As String
    End Class
End Namespace
