Namespace Cylaza.Sysatro.CAS.Domain
    Public Class CareDeskBLL
        Public Function EMR_NursesAssessment(ByVal ptNo As String, ByVal doCode As String, ByVal opnKey As String, ByVal mhCode As String, ByVal cModule As String, ByVal visitNo As String, ByVal visitDate As String, ByVal entryFrom As String, ByVal fromPrint As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function GetEmergencyPhno(ByVal hoCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetLastNurseNotes(ByVal ptNo As String, ByVal visitNo As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetNurseNotes(ByVal ptNo As String, ByVal visitNo As String, ByVal noteType As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function loadERDischargeSummary(ByVal doCode As String, ByVal ptNo As String, ByVal visitNo As String, ByVal hoCode As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
