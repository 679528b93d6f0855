Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>The sessions scheduled for a physiotherapy request (PHYSIOSCHEDULE).</summary>
    Public Class PhysiotherapyScheduleBLL
        ''' <summary>The patient's scheduled procedures of this physiotherapy, by date and session: PHY_DATE, PSC_DESC, PDC_DESC,
        ''' PHY_REMARKS, PHY_STOPDATE, PHY_STOPREASON. The request names it by code; visit, doctor and OP/IP add nothing.</summary>
        Public Function PhysioProcedurePrintOPIP(ByVal ptNo As String, ByVal physioCode As String, ByVal visitNo As String, ByVal doCode As String, ByVal opIp As String) As DataTable
            Return GetTable("SELECT s.phy_date, ss.psc_desc, s.pdc_desc, s.phy_remarks, s.phy_stopdate, s.phy_stopreason FROM physioschedule s " &
                            "JOIN physiotherapy p ON p.physiocode = s.physiocode LEFT JOIN physiosession ss ON ss.psc_code = s.sessioncode " &
                            "WHERE p.pt_no = @p0 AND s.physiocode = @p1 ORDER BY s.phy_date, s.sessioncode, s.slno", ptNo, physioCode)
        End Function

        ''' <summary>The patient's physiotherapy request: REFEREDDOCTOR, REQDOCTOR (name), Physiotherapist, PHY_STARTDATE (dd/MM/yyyy), PHN_DURATION.
        ''' The request names it by code; OP/IP, visit and doctor add nothing.</summary>
        Public Function PhysiodetailsPrint(ByVal ptNo As String, ByVal physioCode As String, ByVal opIp As String, ByVal visitNo As String, ByVal doCode As String) As DataTable
            Return GetTable("SELECT p.refereddoctor, d.docname AS reqdoctor, p.physiotherapist, to_char(p.phy_startdate, 'DD/MM/YYYY') AS phy_startdate, p.phn_duration " &
                            "FROM physiotherapy p LEFT JOIN doctor d ON d.do_code = p.do_code WHERE p.pt_no = @p0 AND p.physiocode = @p1", ptNo, physioCode)
        End Function
    End Class
End Namespace
