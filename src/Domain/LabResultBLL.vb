Namespace Cylaza.Sysatro.CAS.Domain
    Public Class LabResultBLL
        Public Function DrawCytologyTest(ByVal bmcSlNo As String, ByVal bmcCntList As String, ByVal pdCodeSubList As String, ByVal template As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function GetAddendumResultEntry(ByVal bmcSlNo As String, ByVal bmcCnt As String, ByVal pdCode As String, ByVal pdCodeSub As String, ByVal source As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetDifferentialCountResult(ByVal bmcSlNo As String, ByVal bmcCnt As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetFormatedFormResult(ByVal bmcSlNo As String, ByVal bmcCnt As String, ByVal pdCode As String, ByVal pdCodeSub As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetFreeFormResult(ByVal bmcSlNo As String, Optional ByVal bmcCnt As String = "") As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetGlucoseToleranceTest(ByVal bmcSlNo As String, ByVal bmcCnt As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetHistopathology(ByVal bmcSlNo As String, ByVal bmcCnt As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetInterPretation(ByVal bmcSlNo As String, ByVal bmcCnt As String, ByVal pdCode As String, ByVal pdCodeSub As String, ByVal option1 As String, ByVal option2 As String, ByVal option3 As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetLabResults(ByVal ptNo As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal option1 As String, ByVal option2 As String, ByVal option3 As String, ByVal option4 As String, ByVal doCode As String, ByVal option5 As String, ByVal option6 As Integer, ByVal option7 As String, ByVal option8 As Integer, ByVal option9 As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetMicrobiology(ByVal bmcSlNo As String, ByVal bmcCnt As String, ByVal option1 As String, ByVal option2 As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetNormalValue(ByVal bmcSlNo As String, ByVal bmcCnt As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetScanResult(ByVal ptNo As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal billNo As String, ByVal serial As String, ByVal pdCode As String, ByVal doCode As String, ByVal option1 As String, ByVal option2 As Integer, ByVal option3 As String, ByVal option4 As Integer) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetSemenAnalysis(ByVal bmcSlNo As String, ByVal bmcCnt As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetStoolTestResult(ByVal bmcSlNo As String, ByVal bmcCnt As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetUrineMicroResult(ByVal bmcSlNo As String, ByVal bmcCnt As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
