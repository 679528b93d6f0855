Namespace Cylaza.Sysatro.CAS.Domain
    Public Class IPAdmissionBLL
        Public Function Getdata(ByVal ptNo As String, ByVal ipNo As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
