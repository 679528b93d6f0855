Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Physiotherapy requests (PHYSIOTHERAPY), their diagnoses and the notes written on them (PHYSIORESULT).</summary>
    Public Class PhysiotherapyBLL
        ''' <summary>The doctor who requested this physiotherapy of the patient: doc_name, DOC_QUAL, spc_desc, dpc_desc.</summary>
        Public Function GetPhyDocName(ByVal physioCode As String, ByVal ptNo As String) As DataTable
            Return GetTable("SELECT d.docname AS doc_name, d.docqualification AS doc_qual, d.docspeciality AS spc_desc, d.departmentname AS dpc_desc " &
                            "FROM physiotherapy p LEFT JOIN doctor d ON d.do_code = p.do_code WHERE p.physiocode = @p0 AND p.pt_no = @p1", physioCode, ptNo)
        End Function

        ''' <summary>The diagnoses of this physiotherapy (DIAG_DESC, PDC_REMARKS), in their order.</summary>
        Public Function GetPhysioTherapyDiagnosis(ByVal physioCode As String) As DataTable
            Return GetTable("SELECT diag_desc, pdc_remarks FROM physiodiagnosis WHERE physiocode = @p0 ORDER BY slno", physioCode)
        End Function

        ''' <summary>One row per note written for the patient between the two dates: PHYSIOCODE, PHYCNT, PHY_RESULTDATE, PSC_DESC,
        ''' with the request's startdate, reqdate, duration and requesting doctor (DOC_NAME, DOC_QUAL).</summary>
        Public Function GetPreviousResults(ByVal ptNo As String, ByVal fromDate As Date, ByVal toDate As Date) As DataTable
            Return GetTable("SELECT DISTINCT r.physiocode, r.phycnt, r.phy_resultdate, s.psc_desc, p.phy_startdate AS startdate, p.reqdate, " &
                            "p.phn_duration AS duration, d.docname AS doc_name, d.docqualification AS doc_qual " &
                            "FROM physioresult r JOIN physiotherapy p ON p.physiocode = r.physiocode LEFT JOIN doctor d ON d.do_code = p.do_code " &
                            "LEFT JOIN physiosession s ON s.psc_code = r.sessioncode " &
                            "WHERE p.pt_no = @p0 AND r.phy_resultdate BETWEEN @p1 AND @p2 ORDER BY r.phy_resultdate, r.phycnt", ptNo, fromDate, toDate)
        End Function

        ''' <summary>The lines of one note (this physiotherapy, date and note number): Procedure, Machine, Result, Advice, DoctorName.
        ''' Every caller passes mode "rpt".</summary>
        Public Function LoadPhysioresult(ByVal physioCode As String, ByVal resultDate As Date, ByVal phyCnt As String, ByVal mode As String) As DataTable
            Return GetTable("SELECT pdc_desc AS ""procedure"", machine, sresult AS result, advice, physiotherapists AS doctorname FROM physioresult " &
                            "WHERE physiocode = @p0 AND phy_resultdate = @p1 AND phycnt = @p2 ORDER BY slno", physioCode, resultDate, phyCnt)
        End Function

        ''' <summary>Every line of every note of this physiotherapy, by date: PHY_RESULTDATE, sessioncode, SESSIONDESC, PDC_DESC, SRESULT, ADVICE.</summary>
        Public Function PhysioTherapyResult(ByVal physioCode As String) As DataTable
            Return GetTable("SELECT r.phy_resultdate, r.sessioncode, s.psc_desc AS sessiondesc, r.pdc_desc, r.sresult, r.advice " &
                            "FROM physioresult r LEFT JOIN physiosession s ON s.psc_code = r.sessioncode WHERE r.physiocode = @p0 " &
                            "ORDER BY r.phy_resultdate, r.phycnt, r.slno", physioCode)
        End Function

        ''' <summary>The physiotherapy request, with its TREATMENT.</summary>
        Public Function Physiotherapy(ByVal physioCode As String) As DataTable
            Return GetTable("SELECT * FROM physiotherapy WHERE physiocode = @p0", physioCode)
        End Function
    End Class
End Namespace
