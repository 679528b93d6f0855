Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Patients' physical files.</summary>
    Public Class PhyFileBLL
        ''' <summary>The folder name of the physical file; "" when there is none.</summary>
        Public Function GetPhyFolderName(ByVal phySlNo As String, ByVal option1 As String) As String
            Dim dt As DataTable = GetTable("SELECT phy_foldername FROM phyfile WHERE phy_slno = @p0", phySlNo)
            Return If(dt.Rows.Count > 0, dt.Rows(0)(0).ToString(), "")
        End Function
    End Class
End Namespace
