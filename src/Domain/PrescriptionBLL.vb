Namespace Cylaza.Sysatro.CAS.Domain
    Public Class PrescriptionBLL
        Public Function GetToken(ByVal doCode As String, ByVal ptNo As String, ByVal reviewDate As Date) As String
            Throw New NotImplementedException()
        End Function

        Public Function LoadERInfusions(ByVal opnKey As Long) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadERMedications(ByVal opnKey As Long) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadMultiDosage(ByVal opnKey As Long, ByVal option1 As String, ByVal option2 As String, Optional ByVal option3 As String = "") As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadPrescription(ByVal opnKey As Long, ByVal option1 As String, Optional ByVal option2 As String = "", Optional ByVal option3 As String = "", Optional ByVal option4 As String = "") As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
