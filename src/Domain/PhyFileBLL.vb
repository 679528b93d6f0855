Namespace Cylaza.Sysatro.CAS.Domain
    Public Class PhyFileBLL
        Public Function GetPhyFolderName(ByVal phySlNo As String, ByVal option1 As String) As String
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
