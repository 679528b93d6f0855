Namespace Cylaza.Sysatro.CAS.Domain
    Public Class IPConsultBLL
        Public Function GetIPConsultation(ByVal ipNo As String, ByVal ptNo As String, ByVal doCode As String, ByVal entryDate As Date, ByVal cvSlNo As String, ByVal trSlNo As String, ByVal entDate As Date) As IPConsultDto
            Throw New NotImplementedException()
        End Function

        ''' <summary>The admission with this IP number (IPD_DATE the admission date).</summary>
        Public Function Get_IPAdmissDetails(ByVal ipNo As String) As DataTable
            Return GetTable("SELECT * FROM ipadmission WHERE ip_no = @p0", ipNo)
        End Function
    End Class
End Namespace
