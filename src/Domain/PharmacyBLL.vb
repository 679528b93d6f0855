Namespace Cylaza.Sysatro.CAS.Domain
    Public Class PharmacyBLL
        ''' <summary>The items billed on this pharmacy bill: PrescitemCode (the prescribed item), DRC_SALECODE and BilledItem (the item sold).</summary>
        Public Function GetBilledPrescDetails(ByVal bmcSlNo As String, ByVal option1 As String) As DataTable
            Return GetTable("SELECT * FROM pharmacybill WHERE bmc_slno = @p0", bmcSlNo)
        End Function
    End Class
End Namespace
