Namespace Cylaza.Sysatro.CAS.Domain
    Public Class CareDeskBLL
        Public Function EMR_NursesAssessment(ByVal ptNo As String, ByVal doCode As String, ByVal opnKey As String, ByVal mhCode As String, ByVal cModule As String, ByVal visitNo As String, ByVal visitDate As String, ByVal entryFrom As String, ByVal fromPrint As String) As String
            Throw New NotImplementedException()
        End Function

        ''' <summary>The hospital's name (MHC_DESC) and emergency phone number (PHNO).</summary>
        Public Function GetEmergencyPhno(ByVal hoCode As String) As DataTable
            Return GetTable("SELECT m.mhc_desc, h.emergencyphonenumber AS phno FROM multihospital m LEFT JOIN hospitalsettings h ON h.mh_code = m.mh_code WHERE m.mh_code = @p0", hoCode)
        End Function

        ''' <summary>The nurses' notes of the visit, latest first (NA_SLNO, NAD_ARRIVALTIME).</summary>
        Public Function GetLastNurseNotes(ByVal ptNo As String, ByVal visitNo As String) As DataTable
            Return GetTable("SELECT * FROM nursenotes WHERE pt_no = @p0 AND visitno = @p1 ORDER BY na_slno DESC", ptNo, visitNo)
        End Function

        ''' <summary>The nurses' notes of one type (e.g. ERASSESSMENT) of the visit, latest first.</summary>
        Public Function GetNurseNotes(ByVal ptNo As String, ByVal visitNo As String, ByVal noteType As String) As DataTable
            Return GetTable("SELECT * FROM nursenotes WHERE pt_no = @p0 AND visitno = @p1 AND notetype = @p2 ORDER BY na_slno DESC", ptNo, visitNo, noteType)
        End Function

        ''' <summary>The emergency discharge summary (ODC_ columns) the doctor wrote for the visit at this hospital.</summary>
        Public Function loadERDischargeSummary(ByVal doCode As String, ByVal ptNo As String, ByVal visitNo As String, ByVal hoCode As String) As DataTable
            Return GetTable("SELECT * FROM erdischarge WHERE do_code = @p0 AND pt_no = @p1 AND visitno = @p2 AND mh_code = @p3", doCode, ptNo, visitNo, hoCode)
        End Function
    End Class
End Namespace
