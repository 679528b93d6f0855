Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Database-side name of the date functions of GenFunction.</summary>
    Public Class ClassDbFunctions
        Inherits GenFunction
    End Class
End Namespace
