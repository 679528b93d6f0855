' Stand-in for the EMR's sign-in screen, which is not part of this program. GET shows a form;
' POST with the code of a user found in the users table signs that user in (Session UserCode,
' UserName, HoCode) and returns to ReturnUrl.
Imports System.Web.SessionState
Imports Npgsql

Namespace Stubs
    Public Class LoginHandler
        Implements IHttpHandler, IRequiresSessionState

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim returnUrl As String = If(context.Request("ReturnUrl"), "/")
            If context.Request.HttpMethod = "POST" Then
                Using con As New NpgsqlConnection(Configuration.ConfigurationManager.ConnectionStrings("EMR").ConnectionString),
                      cmd As New NpgsqlCommand("SELECT usc_code, usc_name, mh_code FROM users WHERE usc_code = @code", con)
                    con.Open()
                    cmd.Parameters.AddWithValue("code", If(context.Request.Form("UserCode"), ""))
                    Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                        If reader.Read() Then
                            context.Session("UserCode") = reader.GetString(0)
                            context.Session("UserName") = reader.GetString(1)
                            context.Session("HoCode") = reader.GetString(2)
                            context.Response.Redirect(If(returnUrl.StartsWith("/"), returnUrl, "/"), False)
                            Return
                        End If
                    End Using
                End Using
                context.Response.StatusCode = 403
            End If
            context.Response.ContentType = "text/html"
            context.Response.Write("<form method='post'><input name='UserCode' /><input type='submit' value='Sign in' /></form>")
        End Sub
    End Class
End Namespace
