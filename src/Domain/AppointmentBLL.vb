Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Appointments booked for a hospital, and the patient seen at one.</summary>
    Public Class AppointmentBLL
        Private Shared ReadOnly Columns As New Dictionary(Of String, String) From {
            {"APBK_SLNO", "a.apbk_slno"}, {"APBK_LOCALHOSPITALCODE", "a.apbk_localhospitalcode"}}

        ''' <summary>The appointments the criteria select, with the description of their information source (IS_DESC).</summary>
        Public Function RetrieveAsDt(ByVal objCriteria As Criteria) As DataTable
            Dim args As New List(Of Object)
            Dim where As String = objCriteria.ToWhere(Columns, args)
            Return GetTable("SELECT a.*, s.is_desc FROM appointment a LEFT JOIN infosource s ON s.is_code = a.apbk_infosource WHERE " & where, args.ToArray())
        End Function

        ''' <summary>The appointment booked under this serial at this hospital, with the hospital's name (LocalHosiptal).</summary>
        Public Function GetAppointmentInfo(ByVal AppSerial As Long, ByVal LhCode As String, ByVal Schedule As String, ByVal Mode As String) As DataTable
            Return GetTable("SELECT a.*, m.mhc_desc AS localhosiptal FROM appointment a LEFT JOIN multihospital m ON m.mh_code = a.apbk_localhospitalcode " &
                            "WHERE a.apbk_slno = @p0 AND a.apbk_localhospitalcode = @p1", AppSerial, LhCode)
        End Function

        ''' <summary>The registered patient that came to this appointment, with the age in years (AGE).</summary>
        Public Function GetPatientInfoFromVisit(ByVal AppSerial As String, ByVal LhCode As String) As DataTable
            Return GetTable("SELECT p.*, date_part('year', age(p.ptd_dob))::int AS age FROM appointment a JOIN patient p ON p.pt_no = a.pt_no " &
                            "WHERE a.apbk_slno = @p0 AND a.apbk_localhospitalcode = @p1", AppSerial, LhCode)
        End Function
    End Class
End Namespace
