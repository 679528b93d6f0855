Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>The hospitals of the group (MULTIHOSPITAL).</summary>
    Public Class HospitalBLL
        ''' <summary>The hospital with this code; by default the signed-in user's hospital (Session("HoCode")).</summary>
        Public Function RetrieveAsDt(Optional ByVal MhCode As String = "") As DataTable
            If MhCode = "" Then MhCode = CStr(HttpContext.Current.Session("HoCode"))
            Return GetTable("SELECT * FROM multihospital WHERE mh_code = @p0", MhCode)
        End Function
    End Class
End Namespace
