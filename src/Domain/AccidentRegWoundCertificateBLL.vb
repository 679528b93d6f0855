Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Accident register cum wound certificates, their print log and police intimations.</summary>
    Public Class AccidentRegWoundCertificateBLL
        ''' <summary>How many times the certificate with this serial has been printed.</summary>
        Public Function LoadPrintCount(ByVal arSlNo As String) As Integer
            Return CInt(GetTable("SELECT count(*)::int AS cnt FROM accidentprintlog WHERE ar_slno = @p0", arSlNo).Rows(0)("cnt"))
        End Function

        ''' <summary>The certificate of this patient's visit with this doctor (OP or IP); Nothing when there is none.</summary>
        Public Function LoadAccidentRegWoundCert(ByVal ptNo As String, ByVal vsSlNo As String, ByVal doCode As String, ByVal ptType As String) As AccidentRegWoundCertificateDto
            Dim dt As DataTable = GetTable("SELECT a.*, a.pt_no AS ptno FROM accidentregister a WHERE a.pt_no = @p0 AND a.vs_slno = @p1 AND a.do_code = @p2 AND a.pt_type = @p3", ptNo, vsSlNo, doCode, ptType)
            Return If(dt.Rows.Count > 0, ToDto(Of AccidentRegWoundCertificateDto)(dt), Nothing)
        End Function

        ''' <summary>The first value of a field of a table under the caller's condition; "" when no row matches.</summary>
        Public Function GetSpField(ByVal fieldName As String, ByVal tableName As String, ByVal condition As String, ByVal flag As String) As String
            Dim dt As DataTable = GetTable("SELECT " & fieldName & " FROM " & tableName & " WHERE " & condition & " LIMIT 1")
            Return If(dt.Rows.Count > 0, dt.Rows(0)(0).ToString(), "")
        End Function

        ''' <summary>The police intimation of this patient's visit with this doctor; Nothing when there is none.</summary>
        Public Function LoadPoliceIntimation(ByVal ptNo As String, ByVal vsSlNo As String, ByVal doCode As String) As PoliceIntimationDto
            Dim dt As DataTable = GetTable("SELECT * FROM policeintimation WHERE pt_no = @p0 AND vs_slno = @p1 AND do_code = @p2", ptNo, vsSlNo, doCode)
            Return If(dt.Rows.Count > 0, ToDto(Of PoliceIntimationDto)(dt), Nothing)
        End Function

        ''' <summary>Logs one print of the certificate; True when the row was written.</summary>
        Public Function SavePrintLog(ByVal arSlNo As String, ByVal ptNo As String, ByVal visitNo As String, ByVal rights As String) As Boolean
            Return Execute("INSERT INTO accidentprintlog (ar_slno, pt_no, visit_no, rights) VALUES (@p0, @p1, @p2, @p3)", arSlNo, ptNo, visitNo, rights) = 1
        End Function
    End Class
End Namespace
