Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Accident register cum wound certificate record.</summary>
    Public Class AccidentRegWoundCertificateDto
        ''' <summary>
        ''' LoadAccidentRegWoundCert fills one from the accidentregister row that matches patient,
        ''' visit serial, doctor and patient type (OP or IP), and returns Nothing, not an empty Dto,
        ''' when no row matches.
        ''' </summary>
        Public Property HowPoliceInformed As String
        ''' <summary>
        ''' The query also returns pt_no under the alias ptno, the lower-case form of this
        ''' property's name.
        ''' </summary>
        Public Property PtNo As String
        Public Property OpPtno As String
        Public Property IpPtno As String
        ''' <summary>
        ''' An unset Date holds Date.MinValue, and GetDateString returns "" for it, so a missing
        ''' exam, admission, discharge, information or issue date prints blank.
        ''' </summary>
        Public Property DTExam As Date
        Public Property PtName As String
        Public Property PtAge As String
        Public Property PtRelegion As String
        Public Property PtOccupation As String
        Public Property PtFname As String
        Public Property PtSex As String
        Public Property PtAddr As String
        Public Property Idf1 As String
        Public Property Idf2 As String
        Public Property WhomBRT As String
        Public Property Cause As String
        Public Property ClinicalInj As String
        Public Property Sheets As String
        ''' <summary>
        ''' A Boolean starts as False, so a record that never sets it reads as not dying.
        ''' </summary>
        Public Property Dying As Boolean
        Public Property PMInformPlace As String
        Public Property policestation As String
        Public Property Invgst As String
        Public Property AdmDate As Date
        Public Property DisDate As Date
        Public Property DisCondition As String
        Public Property InjuryOpinion As String
        Public Property station As String
        Public Property PatientPhoto As String
        Public Property policerptno As String
        Public Property AccePlace As String
        Public Property InfoDate As Date
        Public Property diagnosis As String
        Public Property WponorPoisn As String
        Public Property Remarks As String
        Public Property PayType As String
        Public Property PayNo As String
        Public Property MedOfficer As String
        Public Property DOI As Date
        Public Property IssuedTo As String
        Public Property ReqNo As String
    End Class
End Namespace
