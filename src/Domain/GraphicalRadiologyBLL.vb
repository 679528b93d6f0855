Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Radiology orders placed on the body chart.</summary>
    Public Class GraphicalRadiologyBLL
        ''' <summary>The radiology orders of a visit by this doctor; with an order date (not Nothing), those of that day only.</summary>
        Public Function GetSavedData(ByVal ptNo As String, ByVal visitNo As String, ByVal doCode As String, ByVal orderDate As Date) As DataTable
            Return GetTable("SELECT * FROM graphicalradiology WHERE pt_no = @p0 AND visit_no = @p1 AND do_code = @p2 AND (@p3::date IS NULL OR vsd_date = @p3::date) ORDER BY vsd_date, cpt_code",
                            ptNo, visitNo, doCode, orderDate)
        End Function
    End Class
End Namespace
