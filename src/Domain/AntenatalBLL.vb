Namespace Cylaza.Sysatro.CAS.Domain
    Public Class AntenatalBLL
        Public Function LoadAntenatalNotes(ByVal opnKey As Long, ByVal ptNo As String, ByVal doCode As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal status As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadPrevPregnancyDetails(ByVal opnKey As Long, ByVal ptNo As String, Optional ByVal callFrom As String = "", Optional ByVal fromDate As Date = Nothing, Optional ByVal toDate As Date = Nothing) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadPrevCourseDetails(ByVal startOpnKey As Long, ByVal ptNo As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadAntenatalCourse(ByVal opnKey As Long, ByVal ptNo As String, ByVal flag As String, ByVal startOpnKey As Long) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadObstetricsRemarks(ByVal opnKey As Long, ByVal ptNo As String, ByVal startOpnKey As Long) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
