Namespace ASP
    ''' <summary>The application class of the web site (Global.asax).</summary>
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class
End Namespace
