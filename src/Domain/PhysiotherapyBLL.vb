Namespace Cylaza.Sysatro.CAS.Domain
    Public Class PhysiotherapyBLL
        Public Function GetPhyDocName(ByVal physioCode As String, ByVal ptNo As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetPhysioTherapyDiagnosis(ByVal physioCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetPreviousResults(ByVal ptNo As String, ByVal fromDate As Date, ByVal toDate As Date) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadPhysioresult(ByVal physioCode As String, ByVal resultDate As Date, ByVal phyCnt As String, ByVal mode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function PhysioTherapyResult(ByVal physioCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function Physiotherapy(ByVal physioCode As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
