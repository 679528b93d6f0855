Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Police intimation record.</summary>
    Public Class PoliceIntimationDto
        ''' <summary>
        ''' AccidentRegWoundCertificateBLL.LoadPoliceIntimation builds one from the policeintimation
        ''' row of a patient's visit with a doctor and returns Nothing when no row matches, so a
        ''' reader checks for Nothing first.
        ''' </summary>
        Public Property PIrefno As String
        Public Property PIto As String
        ''' <summary>
        ''' Left unset, this holds Date.MinValue, which GetDateString prints as "".
        ''' </summary>
        Public Property PIdate As Date
        Public Property PIPtName As String
        Public Property PIPtAge As String
        Public Property PIPtAddr1 As String
        Public Property PIPtAddr2 As String
        Public Property PIPtAddr3 As String
        Public Property PIPtPhno As String
        Public Property PIPtInjCause As String
        Public Property PIPtCmo As String
        Public Property PIoption As String
        Public Property PIdata1 As String
        Public Property PIdata2 As String
    End Class
End Namespace
