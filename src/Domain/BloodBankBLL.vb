Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Blood groups (BLOODGROUP): serial, code and the alias printed for it.</summary>
    Public Class BloodBankBLL
        ''' <summary>The blood groups with this serial and code; an empty value leaves that field out of the match.</summary>
        Public Function GetBloodGroups(ByVal bgSlNo As String, ByVal bgCode As String) As DataTable
            Return GetTable("SELECT * FROM bloodgroup WHERE (COALESCE(@p0, '') = '' OR bg_slno = @p0) AND (COALESCE(@p1, '') = '' OR bg_code = @p1) ORDER BY bg_slno", bgSlNo, bgCode)
        End Function
    End Class
End Namespace
