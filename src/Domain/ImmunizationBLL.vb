Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>The patient's immunization schedule.</summary>
    Public Class ImmunizationBLL
        ''' <summary>The patient's vaccines by age, with due and given dates (dd/MM/yyyy). Mode "PR" gives the whole schedule;
        ''' otherwise only the vaccines of this type (all types when empty), the optional ones only when asked,
        ''' and only the selected ones when PrintSelected.</summary>
        Public Function LoadImmunization(ByVal ptNo As String, ByVal vaccineType As String, ByVal optionalVaccine As Boolean, ByVal printSelected As Boolean, Optional ByVal mode As String = "") As DataTable
            Return GetTable("SELECT age, vaccination, to_char(due_date, 'DD/MM/YYYY') AS due_date, to_char(end_duedate, 'DD/MM/YYYY') AS end_duedate, " &
                            "to_char(given_date, 'DD/MM/YYYY') AS given_date FROM immunization WHERE pt_no = @p0 AND (@p4 = 'PR' OR ((@p1 = '' OR im_type = @p1) " &
                            "AND (@p2::boolean OR NOT isoptional) AND (NOT @p3::boolean OR selected))) ORDER BY sortorder, due_date",
                            ptNo, If(vaccineType, ""), optionalVaccine, printSelected, mode)
        End Function
    End Class
End Namespace
