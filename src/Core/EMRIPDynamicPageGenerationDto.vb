Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Request values for printing a dynamic EMR page.</summary>
    Public Class EMRIPDynamicPageGenerationDto
        Public Property EdnType As String
        Public Property DoctorCode As String
        Public Property PtNo As String
        Public Property IcnSlno As String
        Public Property DFC_SLNO As String
        ''' <summary>
        ''' Held as text, though OpConsultDto and IPConsultDto keep the key as Integer and
        ''' AntenatalBLL takes a Long, where 0 matches every row.
        ''' </summary>
        Public Property OpnKey As String
        Public Property IpNo As String
        Public Property OPIP As String
        Public Property VisitSlNo As String
        Public Property FormAction As String
        Public Property CModule As String
        ''' <summary>
        ''' These dates are text; ConvertToDate reads one in a given format into a Date and returns
        ''' False when it does not match.
        ''' </summary>
        Public Property AdmitDate As String
        Public Property FromDate As String
        Public Property ToDate As String
        Public Property PriorOpnKey As String
        Public Property PriorIcnSlno As String
    End Class
End Namespace
