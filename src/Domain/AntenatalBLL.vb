Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Antenatal records: the notes of each antenatal visit (ANTENATALNOTES, one row per consultation key),
    ''' previous pregnancies, the antenatal course and the obstetrics remarks (investigations). A pregnancy's rows
    ''' carry the consultation key of its first antenatal visit (ANN_STARTOPNKEY). A key of 0 matches all.</summary>
    Public Class AntenatalBLL
        ''' <summary>The antenatal notes of the visit with this key, or of the patient (and doctor) when given, with
        ''' a visit date from fromDate to toDate (an empty date, Nothing, leaves that bound open), oldest first.
        ''' status is passed empty by every caller.</summary>
        Public Function LoadAntenatalNotes(ByVal opnKey As Long, ByVal ptNo As String, ByVal doCode As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal status As String) As DataTable
            Return GetTable("SELECT * FROM antenatalnotes WHERE (@p0::bigint = 0 OR opn_key = @p0::bigint) AND (COALESCE(@p1, '') = '' OR pt_no = @p1) " &
                            "AND (COALESCE(@p2, '') = '' OR do_code = @p2) AND (@p3::date IS NULL OR ant_date >= @p3::date) AND (@p4::date IS NULL OR ant_date <= @p4::date) " &
                            "ORDER BY ant_date, opn_key",
                            opnKey, ptNo, doCode, fromDate, toDate)
        End Function

        ''' <summary>The patient's previous pregnancies entered at the visit with this key (all of them for key 0),
        ''' in serial order. The other arguments are passed empty or "SUMMARY" and do not narrow the list.</summary>
        Public Function LoadPrevPregnancyDetails(ByVal opnKey As Long, ByVal ptNo As String, Optional ByVal callFrom As String = "", Optional ByVal fromDate As Date = Nothing, Optional ByVal toDate As Date = Nothing) As DataTable
            Return GetTable("SELECT * FROM prevpregnancy WHERE pt_no = @p1 AND (@p0::bigint = 0 OR opn_key = @p0::bigint) ORDER BY opn_key, pp_slno", opnKey, ptNo)
        End Function

        ''' <summary>The patient's antenatal course of the pregnancy that started at this key (all for 0), by date.</summary>
        Public Function LoadPrevCourseDetails(ByVal startOpnKey As Long, ByVal ptNo As String) As DataTable
            Return GetTable("SELECT * FROM antenatalcourse WHERE pt_no = @p1 AND (@p0::bigint = 0 OR ann_startopnkey = @p0::bigint) ORDER BY ac_date, ac_slno", startOpnKey, ptNo)
        End Function

        ''' <summary>The patient's antenatal course entries of the visit opnKey and of the pregnancy that started at
        ''' startOpnKey (0: any), by date. flag is "Y" for every caller.</summary>
        Public Function LoadAntenatalCourse(ByVal opnKey As Long, ByVal ptNo As String, ByVal flag As String, ByVal startOpnKey As Long) As DataTable
            Return GetTable("SELECT * FROM antenatalcourse WHERE pt_no = @p1 AND (@p0::bigint = 0 OR opn_key = @p0::bigint) " &
                            "AND (@p2::bigint = 0 OR ann_startopnkey = @p2::bigint) ORDER BY ac_date, ac_slno", opnKey, ptNo, startOpnKey)
        End Function

        ''' <summary>The patient's obstetrics remarks (investigation results) of the visit opnKey and of the pregnancy
        ''' that started at startOpnKey (0: any), by date.</summary>
        Public Function LoadObstetricsRemarks(ByVal opnKey As Long, ByVal ptNo As String, ByVal startOpnKey As Long) As DataTable
            Return GetTable("SELECT * FROM obstetricsremarks WHERE pt_no = @p1 AND (@p0::bigint = 0 OR opn_key = @p0::bigint) " &
                            "AND (@p2::bigint = 0 OR ann_startopnkey = @p2::bigint) ORDER BY ord_date, ord_slno", opnKey, ptNo, startOpnKey)
        End Function
    End Class
End Namespace
