Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>Doctors, their signatures and their treatments.</summary>
    Public Class DoctorBLL
        Private Shared ReadOnly Columns As New Dictionary(Of String, String) From {{"DOCODE", "d.do_code"}}

        ''' <summary>The doctors the criteria select (field DoCode).</summary>
        Public Function Retrieve(ByVal objCriteria As Criteria) As List(Of DoctorDto)
            Dim args As New List(Of Object)
            Dim where As String = objCriteria.ToWhere(Columns, args)
            Return ToList(Of DoctorDto)(GetTable("SELECT d.*, d.docspeciality AS speciality FROM doctor d WHERE " & where, args.ToArray()))
        End Function

        ''' <summary>The doctors (alias A) the caller's condition selects, with DoCode.</summary>
        Public Function GetDatatable(ByVal Condition As String, Optional ByVal Arg2 As String = "", Optional ByVal Arg3 As String = "", Optional ByVal Arg4 As String = "") As DataTable
            Return GetTable("SELECT A.*, A.do_code AS docode FROM doctor A WHERE " & Condition)
        End Function

        ''' <summary>The doctor's signature image (SIG).</summary>
        Public Function GetDoctorSignature(ByVal DoCode As String) As DataTable
            Return GetTable("SELECT sig FROM doctorsignature WHERE do_code = @p0", DoCode)
        End Function

        ''' <summary>The laser hair removal record of this doctor's visit (at this hospital; of this consultation when OpnKey is not "").</summary>
        Public Function GetLaserTreatmentDetails(ByVal DoCode As String, ByVal PtNo As String, ByVal VisitNo As String, ByVal HoCode As String, ByVal OpnKey As String) As DataTable
            Return GetTable("SELECT * FROM laserhairremoval WHERE do_code = @p0 AND pt_no = @p1 AND vsc_slno = @p2 AND mh_code = @p3 AND (@p4::text = '' OR opn_key::text = @p4::text)", DoCode, PtNo, VisitNo, HoCode, OpnKey)
        End Function

        ''' <summary>The laser treatment sessions of the same record, with their date as dd/MM/yyyy (TrDate), in Slno order.</summary>
        Public Function GetTreatmentDetails(ByVal DoCode As String, ByVal PtNo As String, ByVal VisitNo As String, ByVal HoCode As String, ByVal OpnKey As String) As DataTable
            Return GetTable("SELECT opn_key, slno, to_char(trdate, 'DD/MM/YYYY') AS trdate, fluence, pulsewidth, treatmentarea, sideeffect, remark FROM lasertreatment " &
                            "WHERE do_code = @p0 AND pt_no = @p1 AND vsc_slno = @p2 AND mh_code = @p3 AND (@p4::text = '' OR opn_key::text = @p4::text) ORDER BY slno", DoCode, PtNo, VisitNo, HoCode, OpnKey)
        End Function

        ''' <summary>The medicines asked about in the same record, MED_TAKEN 'Y' for those the patient took, in entry order.</summary>
        Public Function GetMedicineTaken(ByVal DoCode As String, ByVal PtNo As String, ByVal VisitNo As String, ByVal HoCode As String, ByVal OpnKey As String) As DataTable
            Return GetTable("SELECT * FROM lasermedicine WHERE do_code = @p0 AND pt_no = @p1 AND vsc_slno = @p2 AND mh_code = @p3 AND (@p4::text = '' OR opn_key::text = @p4::text) ORDER BY med_slno", DoCode, PtNo, VisitNo, HoCode, OpnKey)
        End Function

        ''' <summary>The key (OPN_KEY) of the doctor's consultation of the patient at this visit in this hospital.</summary>
        Public Function GetOpnKey(ByVal DoCode As String, ByVal PtNo As String, ByVal VisitNo As String, ByVal HoCode As String) As DataTable
            Return GetTable("SELECT opnkey AS opn_key FROM opconsult WHERE doctorcode = @p0 AND patientno = @p1 AND visitslno = @p2 AND mh_code = @p3 ORDER BY opnkey DESC", DoCode, PtNo, VisitNo, HoCode)
        End Function
    End Class
End Namespace
