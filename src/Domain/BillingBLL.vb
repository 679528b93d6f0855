Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>
    ''' Declares no members; an instance offers only what Object provides.
    ''' </summary>
    Public Class BillingBLL
    End Class
End Namespace
