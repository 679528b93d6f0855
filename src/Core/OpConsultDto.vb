Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Outpatient consultation.</summary>
    Public Class OpConsultDto
        Public Property OpnKey As Integer
        Public Property VisitSlNo As String
        Public Property PatientNo As String
        Public Property DoctorCode As String
        Public Property VisitDate As Date
        Public Property VisitDateTime As Date
        ''' <summary>
        ''' A new Dto holds Date.MinValue in its dates, which GetDateString turns into "" rather
        ''' than a printed date.
        ''' </summary>
        Public Property ReviewDate As Date
        Public Property InsuranceSlNo As String
        Public Property HistoryOfComplaints As String
        Public Property OtherDiagnosis As String
        ''' <summary>
        ''' Only this text property starts as "", so a new Dto reads "" here but Nothing from the
        ''' other text properties.
        ''' </summary>
        Public Property OtherInvgst As String = ""
        Public Property OtherPrescriptionAdvices As String
        Public Property SignAuthorized As String
    End Class
End Namespace
