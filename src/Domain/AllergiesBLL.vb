Namespace Cylaza.Sysatro.CAS.Domain
    Public Class AllergiesBLL
        ''' <summary>Up to maxRows of the patient's allergies of a type: "D" drugs (GenericName, MedicineItem), "X" others (ALGYTYPE, OtherAllergy).</summary>
        Public Function RetrieveAsDt(ByVal ptNo As String, ByVal maxRows As Integer, ByVal allergyType As String) As DataTable
            Return GetTable("SELECT * FROM allergies WHERE pt_no = @p0 AND al_type = @p1 ORDER BY al_slno LIMIT @p2::int", ptNo, allergyType, maxRows)
        End Function
    End Class
End Namespace
