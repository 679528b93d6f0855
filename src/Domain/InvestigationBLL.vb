Namespace Cylaza.Sysatro.CAS.Domain
    Public Class InvestigationBLL
        Public Function GetMRIRequest(ByVal ptNo As String, ByVal doCode As String, ByVal visitNo As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetMRIStudies(ByVal mrSlNo As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadConsent(ByVal ptNo As String, ByVal ipNo As String, ByVal doCode As String, ByVal consentCode As Long) As DataTable
            Return GetTable("SELECT c.*, d.docname AS doc_name FROM consent c LEFT JOIN doctor d ON d.do_code = c.surgeon_code " &
                            "WHERE c.pt_no = @p0 AND c.ip_no = @p1 AND c.do_code = @p2 AND c.consent_code = @p3", ptNo, ipNo, doCode, consentCode)
        End Function

        Public Function LoadConsentProcedures(ByVal consentCode As Long, ByVal consentType As String) As DataTable
            Return GetTable("SELECT description FROM consentprocedure WHERE consent_code = @p0 AND consent_type = @p1 ORDER BY description", consentCode, consentType)
        End Function

        Public Function LoadDischargeInvgst(ByVal ipNo As String, ByVal doCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadElectroNeurophysiology(ByVal ptNo As String, ByVal visitNo As String, ByVal doCode As String, ByVal enCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadInvestigations(ByVal opnKey As Long, ByVal investigationType As InvestigationDto.InvestigationType, ByVal doCode As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
