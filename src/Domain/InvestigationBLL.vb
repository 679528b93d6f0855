Namespace Cylaza.Sysatro.CAS.Domain
    Public Class InvestigationBLL
        Public Function GetMRIRequest(ByVal ptNo As String, ByVal doCode As String, ByVal visitNo As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetMRIStudies(ByVal mrSlNo As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadConsent(ByVal ptNo As String, ByVal ipNo As String, ByVal doCode As String, ByVal consentCode As Long) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadConsentProcedures(ByVal consentCode As Long, ByVal consentType As String) As DataTable
            Throw New NotImplementedException()
        End Function

        ''' <summary>The investigations the doctor ordered for the admission at discharge (columns as LoadInvestigations).</summary>
        Public Function LoadDischargeInvgst(ByVal ipNo As String, ByVal doCode As String) As DataTable
            Return GetTable("SELECT type, invgroup AS ""Group"", description, cpt, qty, remarks, futuredate FROM investigation WHERE ip_no = @p0 AND do_code = @p1", ipNo, doCode)
        End Function

        Public Function LoadElectroNeurophysiology(ByVal ptNo As String, ByVal visitNo As String, ByVal doCode As String, ByVal enCode As String) As DataTable
            Throw New NotImplementedException()
        End Function

        ''' <summary>The investigations ordered in the consultation: Type, Group, Description, CPT, Qty, Remarks, FutureDate.
        ''' The page asks for them all (InvestigationType.All) and filters by Type itself; the doctor is the consultation's.</summary>
        Public Function LoadInvestigations(ByVal opnKey As Long, ByVal investigationType As InvestigationDto.InvestigationType, ByVal doCode As String) As DataTable
            Return GetTable("SELECT type, invgroup AS ""Group"", description, cpt, qty, remarks, futuredate FROM investigation WHERE opnkey = @p0", opnKey)
        End Function
    End Class
End Namespace
