Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Anaesthesia records (ANAESTHESIARECORD), their people and items (ANAESTHESIADETAIL) and monitoring (ANAESTHESIAMONITORING).</summary>
    Public Class OperationNotesBLL
        ''' <summary>The patient's anaesthesia record with this code.</summary>
        Public Function GetAnaesthesiaRecord(ByVal ptNo As String, ByVal anCode As String, ByVal doCode As String, ByVal ipNo As String, ByVal visitNo As String) As DataTable
            Return GetTable("SELECT * FROM anaesthesiarecord WHERE pt_no = @p0 AND an_code::text = @p1", ptNo, anCode)
        End Function

        ''' <summary>The record's details of one type (SU surgeons, AS anaesthesiologists, AN anaesthesia, IM airway,
        ''' PR procedures, IV access, RE regional), in their order, with the doctor's name (DOC_NAME).</summary>
        Public Function GetAnaesthesiaRecordDetails(ByVal detailType As String, ByVal anCode As Long) As DataTable
            Return GetTable("SELECT a.*, d.docname AS doc_name FROM anaesthesiadetail a LEFT JOIN doctor d ON d.do_code = a.do_code " &
                            "WHERE a.det_type = @p0 AND a.an_code = @p1 ORDER BY a.sl_no", detailType, anCode)
        End Function

        ''' <summary>The record's monitoring periods, in time order. The option is passed 0 by every caller.</summary>
        Public Function GetAnasthesiaMonitoring(ByVal anCode As Long, ByVal option1 As Integer) As DataTable
            Return GetTable("SELECT * FROM anaesthesiamonitoring WHERE an_code = @p0 ORDER BY amd_timefrom", anCode)
        End Function
    End Class
End Namespace
