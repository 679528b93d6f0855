Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Eye examinations and the spectacle prescriptions written from them.</summary>
    Public Class SpectacleBLL
        ''' <summary>The eye examination for the print, with its patient (name, age in years, salutation), doctor and users:
        ''' by its code when eyeCode is not 0, else the latest of this patient's visit with this doctor.</summary>
        Public Function GetSpectaclePrescriptionforprint(ByVal ptNo As String, ByVal vscSlNo As String, ByVal doCode As String, ByVal eyeCode As Long) As DataTable
            Return GetTable("SELECT e.*, COALESCE(p.ptc_ptname, '') AS ptname, date_part('year', age(p.ptd_dob))::int AS ptn_yearage, p.ptc_sex, " &
                            "p.ptc_mobile, p.ptc_loadd1, p.ptc_loadd3, CASE p.ptc_sex WHEN 'M' THEN 'Mr.' WHEN 'F' THEN 'Ms.' ELSE '' END AS patsacalias, " &
                            "COALESCE(d.salutalias, '') AS docsacalias, COALESCE(d.docname, '') AS doc_name, COALESCE(d.departmentname, '') AS department, " &
                            "f.usc_name, l.usc_name AS username FROM eyeexamination e JOIN patient p ON p.pt_no = e.pt_no " &
                            "LEFT JOIN doctor d ON d.do_code = e.do_code LEFT JOIN users f ON f.usc_code = e.usc_code LEFT JOIN users l ON l.usc_code = e.lastusc_code " &
                            "WHERE e.pt_no = @p0 AND ((@p3::bigint = 0 AND e.vsc_slno = @p1 AND e.do_code = @p2) OR e.eye_code = @p3::bigint) ORDER BY e.eye_code DESC LIMIT 1",
                            ptNo, vscSlNo, doCode, eyeCode)
        End Function
    End Class
End Namespace
