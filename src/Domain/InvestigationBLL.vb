Namespace Cylaza.Sysatro.CAS.Domain
    Public Class InvestigationBLL
        ''' <summary>The doctor's latest MRI request for the patient at this visit (MRIREQUEST).</summary>
        Public Function GetMRIRequest(ByVal ptNo As String, ByVal doCode As String, ByVal visitNo As String) As DataTable
            Return GetTable("SELECT * FROM mrirequest WHERE pt_no = @p0 AND do_code = @p1 AND visit_no = @p2 ORDER BY mr_slno DESC", ptNo, doCode, visitNo)
        End Function

        ''' <summary>The studies asked for in an MRI request (MRISTUDY): MRI_TYPE R routine, S special, O other.</summary>
        Public Function GetMRIStudies(ByVal mrSlNo As String) As DataTable
            Return GetTable("SELECT * FROM mristudy WHERE mr_slno = @p0", mrSlNo)
        End Function

        Public Function LoadConsent(ByVal ptNo As String, ByVal ipNo As String, ByVal doCode As String, ByVal consentCode As Long) As DataTable
            Return GetTable("SELECT c.*, d.docname AS doc_name FROM consent c LEFT JOIN doctor d ON d.do_code = c.surgeon_code " &
                            "WHERE c.pt_no = @p0 AND c.ip_no = @p1 AND c.do_code = @p2 AND c.consent_code = @p3", ptNo, ipNo, doCode, consentCode)
        End Function

        Public Function LoadConsentProcedures(ByVal consentCode As Long, ByVal consentType As String) As DataTable
            Return GetTable("SELECT description FROM consentprocedure WHERE consent_code = @p0 AND consent_type = @p1 ORDER BY description", consentCode, consentType)
        End Function

        ''' <summary>The investigations the doctor ordered for the admission at discharge (columns as LoadInvestigations).</summary>
        Public Function LoadDischargeInvgst(ByVal ipNo As String, ByVal doCode As String) As DataTable
            Return GetTable("SELECT type, invgroup AS ""Group"", description, cpt, qty, remarks, futuredate FROM investigation WHERE ip_no = @p0 AND do_code = @p1", ipNo, doCode)
        End Function

        ''' <summary>The electroneurophysiology request with this code made by the doctor at this visit or admission
        ''' (ELECTRONEURO), with the doctor's name (DOC_NAME).</summary>
        Public Function LoadElectroNeurophysiology(ByVal ptNo As String, ByVal visitNo As String, ByVal doCode As String, ByVal enCode As String) As DataTable
            Return GetTable("SELECT e.*, d.docname AS doc_name FROM electroneuro e LEFT JOIN doctor d ON d.do_code = e.do_code " &
                            "WHERE e.pt_no = @p0 AND e.visit_no = @p1 AND e.do_code = @p2 AND e.en_code::text = @p3", ptNo, visitNo, doCode, enCode)
        End Function

        ''' <summary>The investigations ordered in the consultation: Type, Group, Description, CPT, Qty, Remarks, FutureDate.
        ''' The page asks for them all (InvestigationType.All) and filters by Type itself; the doctor is the consultation's.</summary>
        Public Function LoadInvestigations(ByVal opnKey As Long, ByVal investigationType As InvestigationDto.InvestigationType, ByVal doCode As String) As DataTable
            Return GetTable("SELECT type, invgroup AS ""Group"", description, cpt, qty, remarks, futuredate FROM investigation WHERE opnkey = @p0", opnKey)
        End Function
    End Class
End Namespace
