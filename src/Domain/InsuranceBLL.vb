Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Patients' insurance policies.</summary>
    Public Class InsuranceBLL
        ''' <summary>The patient's insurances; with IncludeExpired False, only those not yet expired.</summary>
        Public Function GetInsurances(ByVal PtNo As String, ByVal IncludeExpired As Boolean) As DataTable
            Return GetTable("SELECT * FROM insurance WHERE pt_no = @p0 AND (@p1::boolean OR todate >= current_date)", PtNo, IncludeExpired)
        End Function

        ''' <summary>The insurance with this serial number.</summary>
        Public Function GetInsurancesByInsSlNo(ByVal InsSlNo As String) As InsuranceDto
            Return ToDto(Of InsuranceDto)(GetTable("SELECT * FROM insurance WHERE ins_slno = @p0", InsSlNo))
        End Function
    End Class
End Namespace
