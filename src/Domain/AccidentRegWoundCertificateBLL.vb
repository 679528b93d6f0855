Namespace Cylaza.Sysatro.CAS.Domain
    Public Class AccidentRegWoundCertificateBLL
        Public Function LoadPrintCount(ByVal arSlNo As String) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function LoadAccidentRegWoundCert(ByVal ptNo As String, ByVal vsSlNo As String, ByVal doCode As String, ByVal ptType As String) As AccidentRegWoundCertificateDto
            Throw New NotImplementedException()
        End Function

        Public Function GetSpField(ByVal fieldName As String, ByVal tableName As String, ByVal condition As String, ByVal flag As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function LoadPoliceIntimation(ByVal ptNo As String, ByVal vsSlNo As String, ByVal doCode As String) As PoliceIntimationDto
            Throw New NotImplementedException()
        End Function

        Public Function SavePrintLog(ByVal arSlNo As String, ByVal ptNo As String, ByVal visitNo As String, ByVal rights As String) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
