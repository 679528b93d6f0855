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

        ''' <summary>Formats a date value; an empty value or date (Date.MinValue) gives "".</summary>
        Public Function GetDateString(ByVal Value As Object, ByVal Format As String) As String
            If Value Is Nothing OrElse IsDBNull(Value) OrElse Value.ToString() = "" Then Return ""
            If TypeOf Value Is Date AndAlso CDate(Value) = Date.MinValue Then Return ""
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

        ''' <summary>The HMAC-SHA256 of the message (UTF-8) under the key, in Base64; URL-safe Base64 (- _ and no padding) when UrlSafe.</summary>
        Public Function GetHMACSHA256(ByVal Message As String, ByVal Key As String, ByVal UrlSafe As Boolean) As String
            Using hmac As New System.Security.Cryptography.HMACSHA256(System.Text.Encoding.UTF8.GetBytes(Key))
                Return ToBase64(hmac.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Message)), UrlSafe)
            End Using
        End Function

        ''' <summary>Encrypts the text with AES-256-CBC under the key of appSetting "EncryptKey" (its SHA-256), a fresh IV in front;
        ''' Mode "A" (the page's only one) gives URL-safe Base64, any other plain Base64.</summary>
        Public Function GetEncriptData(ByVal Data As String, ByVal Mode As String) As String
            Using aes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create(), sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                aes.Key = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(System.Configuration.ConfigurationManager.AppSettings("EncryptKey")))
                aes.GenerateIV()
                Dim plain As Byte() = System.Text.Encoding.UTF8.GetBytes(Data)
                Using enc As System.Security.Cryptography.ICryptoTransform = aes.CreateEncryptor()
                    Return ToBase64(aes.IV.Concat(enc.TransformFinalBlock(plain, 0, plain.Length)).ToArray(), Mode = "A")
                End Using
            End Using
        End Function

        Private Shared Function ToBase64(ByVal Bytes As Byte(), ByVal UrlSafe As Boolean) As String
            Dim text As String = Convert.ToBase64String(Bytes)
            Return If(UrlSafe, text.TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c), text)
        End Function

        ''' <summary>Sends an HTTP request (Body, when given, as form data) and puts the answer's text, or the error, in Message;
        ''' True when the server answered with success.</summary>
        Public Function SendRequest(ByVal Url As String, ByVal Body As String, ByVal Method As String, ByRef Message As String) As Boolean
            Try
                Dim request As Net.HttpWebRequest = CType(Net.WebRequest.Create(Url), Net.HttpWebRequest)
                request.Method = Method
                request.Timeout = 30000
                If Not String.IsNullOrEmpty(Body) Then
                    request.ContentType = "application/x-www-form-urlencoded"
                    Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(Body)
                    Using stream As Stream = request.GetRequestStream()
                        stream.Write(bytes, 0, bytes.Length)
                    End Using
                End If
                Using response As Net.WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                    Message = reader.ReadToEnd()
                End Using
                Return True
            Catch ex As Exception
                Message = ex.Message
                AddToLogFile("SendRequest " & Url, ex)
                Return False
            End Try
        End Function

        ''' <summary>Mails the body with the attachment through the SMTP server of web.config (system.net/mailSettings);
        ''' Cc and Bcc may hold several addresses split by "," or ";". False (and a log line) when it fails.</summary>
        Public Function SendAttachedMail(ByVal ToAddress As String, ByVal Subject As String, ByVal Body As String, ByVal Cc As String, ByVal Bcc As String, ByVal IsHtml As Boolean, ByVal Attachment As Stream, ByVal AttachmentName As String) As Boolean
            Try
                Using mail As New Net.Mail.MailMessage(), smtp As New Net.Mail.SmtpClient()
                    mail.To.Add(ToAddress.Replace(";", ","))
                    If Cc <> "" Then mail.CC.Add(Cc.Replace(";", ","))
                    If Bcc <> "" Then mail.Bcc.Add(Bcc.Replace(";", ","))
                    mail.Subject = Subject
                    mail.Body = Body
                    mail.IsBodyHtml = IsHtml
                    If Attachment IsNot Nothing Then mail.Attachments.Add(New Net.Mail.Attachment(Attachment, AttachmentName))
                    smtp.Send(mail)
                End Using
                Return True
            Catch ex As Exception
                AddToLogFile("SendAttachedMail to " & ToAddress, ex)
                Return False
            End Try
        End Function

        ''' <summary>Reads the print tables a template declares and takes their declarations out of it. A declaration is an HTML comment:
        '''   &lt;!--&lt;PrintTable Name="[item List]" TableStyle=".." HeaderRowStyle=".." HeaderDefaultCellStyle=".." ItemRowStyle=".." ItemDefaultCellStyle=".."&gt;
        '''        &lt;Field Id="MedicineName" Title="Medicine" Visible="N" HeaderStyle=".." ItemStyle=".." /&gt; ... &lt;/PrintTable&gt;--&gt;
        ''' (every attribute but Name and Id may be left out; Visible="N" hides a column).</summary>
        Public Function GetPrintTable(ByRef Template As String) As PrintTableList
            Dim list As New PrintTableList
            Dim pattern As New System.Text.RegularExpressions.Regex("<!--\s*(<PrintTable\b.*?</PrintTable>)\s*-->", System.Text.RegularExpressions.RegexOptions.Singleline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            For Each found As System.Text.RegularExpressions.Match In pattern.Matches(Template)
                Dim element As System.Xml.Linq.XElement = System.Xml.Linq.XElement.Parse(found.Groups(1).Value)
                Dim table As New PrintTable With {.Name = Attr(element, "Name"), .TableStyle = Attr(element, "TableStyle"), .HeaderRowStyle = Attr(element, "HeaderRowStyle"),
                    .HeaderDefaultCellStyle = Attr(element, "HeaderDefaultCellStyle"), .ItemRowStyle = Attr(element, "ItemRowStyle"), .ItemDefaultCellStyle = Attr(element, "ItemDefaultCellStyle")}
                For Each field As System.Xml.Linq.XElement In element.Elements("Field")
                    table.Fields.Add(New PrintField With {.Id = Attr(field, "Id"), .Title = Attr(field, "Title"), .Visible = Attr(field, "Visible").ToUpper() <> "N",
                        .HeaderStyle = Attr(field, "HeaderStyle"), .ItemStyle = Attr(field, "ItemStyle")})
                Next
                list.PrintTables.Add(table)
            Next
            Template = pattern.Replace(Template, "")
            Return list
        End Function

        Private Shared Function Attr(ByVal Element As System.Xml.Linq.XElement, ByVal Name As String) As String
            Return If(CStr(Element.Attribute(Name)), "")
        End Function
    End Class
End Namespace
