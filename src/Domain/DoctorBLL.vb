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

        Public Function GetLaserTreatmentDetails(ByVal DoCode As String, ByVal PtNo As String, ByVal VisitNo As String, ByVal HoCode As String, ByVal OpnKey As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetTreatmentDetails(ByVal DoCode As String, ByVal PtNo As String, ByVal VisitNo As String, ByVal HoCode As String, ByVal OpnKey As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetMedicineTaken(ByVal DoCode As String, ByVal PtNo As String, ByVal VisitNo As String, ByVal HoCode As String, ByVal OpnKey As String) As DataTable
            Throw New NotImplementedException()
        End Function

        Public Function GetOpnKey(ByVal DoCode As String, ByVal PtNo As String, ByVal VisitNo As String, ByVal HoCode As String) As DataTable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
