Namespace Cylaza.Sysatro.CAS.Domain
    Public Class SurgeryRequestBLL
        ''' <summary>
        ''' Returns the declaration rows that match all four keys, with the doctor's name added as
        ''' doc_name. The left join keeps a row even when its do_code has no doctor; doc_name is
        ''' then null.
        ''' </summary>
        Public Function GetSurgeryDeclarationDetails(ByVal ptNo As String, ByVal actDate As Date, ByVal doCode As String, ByVal tbSlNo As String) As DataTable
            Return GetTable("SELECT s.*, d.docname AS doc_name FROM surgerydeclaration s LEFT JOIN doctor d ON d.do_code = s.do_code " &
                            "WHERE s.pt_no = @p0 AND s.act_date = @p1 AND s.do_code = @p2 AND s.tb_slno = @p3", ptNo, actDate, doCode, tbSlNo)
        End Function

        ''' <summary>
        ''' Returns the item descriptions of the declaration picked by the same four keys, ordered
        ''' by src_code. Items are joined to their declaration on tb_slno alone.
        ''' </summary>
        Public Function GetSurgeryDescription(ByVal ptNo As String, ByVal actDate As Date, ByVal doCode As String, ByVal tbSlNo As String) As DataTable
            Return GetTable("SELECT i.src_desc FROM surgerydeclarationitem i JOIN surgerydeclaration s ON s.tb_slno = i.tb_slno " &
                            "WHERE s.pt_no = @p0 AND s.act_date = @p1 AND s.do_code = @p2 AND s.tb_slno = @p3 ORDER BY i.src_code", ptNo, actDate, doCode, tbSlNo)
        End Function

        ''' <summary>
        ''' Returns the diagnoses for one request number and surgery code, ordered by ic_code.
        ''' </summary>
        Public Function GetSurgeryDiagnosis(ByVal srSlNo As String, ByVal srCode As String) As DataTable
            Return GetTable("SELECT * FROM surgerydiagnosis WHERE sr_slno = @p0 AND src_code = @p1 ORDER BY ic_code", srSlNo, srCode)
        End Function

        ''' <summary>
        ''' Returns the request row with the requesting doctor's name as reqdoc; reqdoc is null when
        ''' no doctor matches.
        ''' </summary>
        Public Function GetSurgeryRequestDetails(ByVal srSlNo As String) As DataTable
            Return GetTable("SELECT s.*, d.docname AS reqdoc FROM surgeryrequest s LEFT JOIN doctor d ON d.do_code = s.do_code WHERE s.sr_slno = @p0", srSlNo)
        End Function
    End Class
End Namespace
