Namespace Cylaza.Sysatro.CAS.Domain
    Public Class PrescriptionBLL
        Public Function GetToken(ByVal doCode As String, ByVal ptNo As String, ByVal reviewDate As Date) As String
            Throw New NotImplementedException()
        End Function

        ''' <summary>The infusions given in the emergency consultation, in order.</summary>
        Public Function LoadERInfusions(ByVal opnKey As Long) As DataTable
            Return GetTable("SELECT to_char(i.ordered_at, 'DD/MM/YYYY') AS orderdate, to_char(i.ordered_at, 'HH24:MI') AS ordertime, i.fluidname, i.inftime, i.additives, d.docname AS ordereddrname, " &
                            "i.starttime, i.endtime, i.givenby, i.checkedby FROM erinfusion i LEFT JOIN doctor d ON d.do_code = i.do_code WHERE i.opn_key = @p0::int ORDER BY i.ordered_at", opnKey)
        End Function

        ''' <summary>The medicines given in the emergency consultation, in order.</summary>
        Public Function LoadERMedications(ByVal opnKey As Long) As DataTable
            Return GetTable("SELECT m.edittime, m.fullmedicinename, m.dosage, m.uom, m.route, d.docname AS ordereddoc, to_char(m.given_at, 'DD/MM/YYYY HH24:MI') AS giventime, m.givenby, m.checkedby " &
                            "FROM ermedication m LEFT JOIN doctor d ON d.do_code = m.do_code WHERE m.opn_key = @p0::int ORDER BY m.edittime", opnKey)
        End Function

        Public Function LoadMultiDosage(ByVal opnKey As Long, ByVal option1 As String, ByVal option2 As String, Optional ByVal option3 As String = "") As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function LoadPrescription(ByVal opnKey As Long, ByVal option1 As String, Optional ByVal option2 As String = "", Optional ByVal option3 As String = "", Optional ByVal option4 As String = "") As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
