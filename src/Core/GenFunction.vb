Imports System.Globalization
Imports System.IO

Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>General functions the pages share: log file, session check, dates, hospital header, scripts.</summary>
    Public Class GenFunction

        ''' <summary>Appends a line (and the exception, if any) to the application's log file, App_Data\ErrorLog.txt.</summary>
        Public Sub AddToLogFile(ByVal Message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal UserCode As String = "", Optional ByVal ModuleName As String = "")
            Try
                Dim folder As String = HttpContext.Current.Server.MapPath("~/App_Data")
                Directory.CreateDirectory(folder)
                Dim line As String = Date.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & " " & UserCode & " " & ModuleName & " " & Message
                If ex IsNot Nothing Then line &= Environment.NewLine & ex.ToString()
                File.AppendAllText(Path.Combine(folder, "ErrorLog.txt"), line & Environment.NewLine)
            Catch
            End Try
        End Sub

        ''' <summary>Sends a request with no signed-in user to the sign-in page, which returns to this URL.</summary>
        Public Sub CheckSession()
            Dim ctx As HttpContext = HttpContext.Current
            If ctx.Session("UserCode") Is Nothing OrElse ctx.Session("UserCode").ToString() = "" Then
                ctx.Response.Redirect("~/Login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(ctx.Request.RawUrl), True)
            End If
        End Sub

        ''' <summary>Formats a date value; an empty value gives "".</summary>
        Public Function GetDateString(ByVal Value As Object, ByVal Format As String) As String
            If Value Is Nothing OrElse IsDBNull(Value) OrElse Value.ToString() = "" Then Return ""
            Return CDate(Value).ToString(Format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Reads a date written in the given format (or a date value) into Result; False when it is not one.</summary>
        Public Function ConvertToDate(ByVal Value As Object, ByRef Result As Date, ByVal Format As String) As Boolean
            If Value Is Nothing OrElse IsDBNull(Value) Then Return False
            If TypeOf Value Is Date Then
                Result = CDate(Value)
                Return True
            End If
            Return Date.TryParseExact(Value.ToString().Trim(), Format, CultureInfo.InvariantCulture, DateTimeStyles.None, Result)
        End Function

        ''' <summary>Fills the hospital header of a printout: [Hospital Name], [HospitalAddress], [HospitalPhone].</summary>
        Public Sub HospitalInformation(ByRef Html As String, Optional ByVal MhCode As String = "")
            Dim dt As DataTable = New HospitalBLL().RetrieveAsDt(MhCode)
            If dt.Rows.Count = 0 Then Return
            With dt.Rows(0)
                Html = Html.Replace("[Hospital Name]", HttpUtility.HtmlEncode(.Item("MHC_DESC").ToString()))
                Html = Html.Replace("[HospitalAddress]", HttpUtility.HtmlEncode(.Item("MHC_ADDRESS").ToString()))
                Html = Html.Replace("[HospitalPhone]", HttpUtility.HtmlEncode(.Item("MHC_PHONE").ToString()))
            End With
        End Sub

        ''' <summary>Registers a start-up script on the page.</summary>
        Public Sub RunScript(ByVal Page As System.Web.UI.Page, ByVal Script As String, ByVal AddScriptTags As Boolean)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), Script, Script, AddScriptTags)
        End Sub

        Public Function GetHMACSHA256(ByVal Message As String, ByVal Key As String, ByVal UrlSafe As Boolean) As String
            Throw New NotImplementedException()
        End Function

        Public Function GetEncriptData(ByVal Data As String, ByVal Mode As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function SendRequest(ByVal Url As String, ByVal Body As String, ByVal Method As String, ByRef Message As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function SendAttachedMail(ByVal ToAddress As String, ByVal Subject As String, ByVal Body As String, ByVal Cc As String, ByVal Bcc As String, ByVal IsHtml As Boolean, ByVal Attachment As Stream, ByVal AttachmentName As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function GetPrintTable(ByRef Template As String) As PrintTableList
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
