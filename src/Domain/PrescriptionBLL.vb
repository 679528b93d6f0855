Namespace Cylaza.Sysatro.CAS.Domain
    Public Class PrescriptionBLL
        ''' <summary>The token of the patient's appointment with the doctor on that day, or "" when none is booked.</summary>
        Public Function GetToken(ByVal doCode As String, ByVal ptNo As String, ByVal reviewDate As Date) As String
            Dim dt As DataTable = GetTable("SELECT apbk_tokenno FROM appointment WHERE apbk_doctorcode = @p0 AND pt_no = @p1 AND apbk_date = @p2::date AND apbk_tokenno IS NOT NULL ORDER BY apbk_slno LIMIT 1", doCode, ptNo, reviewDate)
            Return If(dt.Rows.Count > 0, dt.Rows(0)(0).ToString(), "")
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

        ''' <summary>The dosage steps of the consultation's medicines with several frequencies, in their order. Callers read them by
        ''' position: 3 dosage, 4 period, 7 frequency, 8 period type (Days/Weeks/Hours/Months), 12 remarks; and by ItemCode, VSNORDER, ExtMedCode.
        ''' The other arguments (item code filter, language) are passed empty or as given by the callers and select nothing more.</summary>
        Public Function LoadMultiDosage(ByVal opnKey As Long, ByVal option1 As String, ByVal option2 As String, Optional ByVal option3 As String = "") As DataTable
            Return GetTable("SELECT opnkey, itemcode, vsnorder, dosage, period, extmedcode, stepno, frequency, periodtype, " &
                            "uom, route, dosetime, remarks FROM opmultidosage WHERE opnkey = @p0 ORDER BY vsnorder, stepno", opnKey)
        End Function

        ''' <summary>The medicines prescribed in the consultation, in their order (the other arguments select nothing more).</summary>
        Public Function LoadPrescription(ByVal opnKey As Long, ByVal option1 As String, Optional ByVal option2 As String = "", Optional ByVal option3 As String = "", Optional ByVal option4 As String = "") As DataTable
            Return GetTable("SELECT * FROM opprescription WHERE opnkey = @p0 ORDER BY itemslno", opnKey)
        End Function
    End Class
End Namespace
