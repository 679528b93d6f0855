Imports System.Net
Imports Npgsql

''' <summary>The running site (scripts/start.sh) and its database: signs in through the sign-in stand-in
''' and inserts the rows a test needs.</summary>
Public Module Site
    Public ReadOnly BaseUrl As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080")
    Private ReadOnly Cookies As New CookieContainer()
    Private SignedIn As Boolean

    ''' <summary>Runs SQL on the site's database; @p0, @p1 ... take the values given.</summary>
    Public Sub Sql(ByVal text As String, ByVal ParamArray values() As Object)
        Using con As New NpgsqlConnection("Host=127.0.0.1;Port=5432;Database=emr;Username=emr;Password=emr"), cmd As New NpgsqlCommand(text, con)
            con.Open()
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A key no other run has used.</summary>
    Public Function NewKey(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    Private LastNumber As Integer = CInt(DateTimeOffset.UtcNow.ToUnixTimeSeconds() Mod 2000000L) * 1000

    ''' <summary>A number no other run has used, 10 past the last one (so n + 1 ... n + 9 are free too).</summary>
    Public Function NewNumber() As Integer
        Return Threading.Interlocked.Add(LastNumber, 10)
    End Function

    ''' <summary>The Session value the API routes expect for this message: its HMAC-SHA256 under "ElAPISession", URL-safe Base64.</summary>
    Public Function ApiSession(ByVal message As String) As String
        Using h As New System.Security.Cryptography.HMACSHA256(Text.Encoding.UTF8.GetBytes("ElAPISession"))
            Return Convert.ToBase64String(h.ComputeHash(Text.Encoding.UTF8.GetBytes(message))).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Using
    End Function

    ''' <summary>The test hospital's WebImagePath setting (set to /PatientImages when it has none).</summary>
    Public Function WebImagePath() As String
        Using con As New NpgsqlConnection("Host=127.0.0.1;Port=5432;Database=emr;Username=emr;Password=emr"),
              cmd As New NpgsqlCommand("INSERT INTO hospitalsettings (mh_code, webimagepath) VALUES ('TH', '/PatientImages') " &
                                       "ON CONFLICT (mh_code) DO UPDATE SET webimagepath = COALESCE(hospitalsettings.webimagepath, EXCLUDED.webimagepath) RETURNING webimagepath", con)
            con.Open()
            Return CStr(cmd.ExecuteScalar())
        End Using
    End Function

    Public Function Send(ByVal path As String, Optional ByVal signIn As Boolean = True, Optional ByVal method As String = "GET", Optional ByVal body As String = Nothing, Optional ByVal contentType As String = "application/x-www-form-urlencoded") As HttpWebResponse
        If signIn Then EnsureSignedIn()
        Dim request As HttpWebRequest = CType(WebRequest.Create(BaseUrl & path), HttpWebRequest)
        request.AllowAutoRedirect = False
        request.Method = method
        If signIn Then request.CookieContainer = Cookies
        If body IsNot Nothing Then
            request.ContentType = contentType
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(body)
            Using stream As IO.Stream = request.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Try
            Return CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            Return CType(ex.Response, HttpWebResponse)
        End Try
    End Function

    ''' <summary>The page's answer to a signed-in GET, as text.</summary>
    Public Function GetPage(ByVal path As String, Optional ByVal signIn As Boolean = True) As String
        Using response As HttpWebResponse = Send(path, signIn), reader As New IO.StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>The text of a page: tags and runs of white space become one space.</summary>
    Public Function PlainText(ByVal html As String) As String
        Return Text.RegularExpressions.Regex.Replace(html, "(<[^>]*>|\s)+", " ")
    End Function

    Private Sub EnsureSignedIn()
        If SignedIn Then Return
        Sql("INSERT INTO multihospital (mh_code, mhc_desc, mhc_address, mhc_phone) VALUES ('TH', 'Test Hospital', '1 Test Road', '555-0100') ON CONFLICT DO NOTHING")
        Sql("INSERT INTO users VALUES ('TESTUSER', 'test user', 'TH') ON CONFLICT DO NOTHING")
        Dim request As HttpWebRequest = CType(WebRequest.Create(BaseUrl & "/Login.aspx?ReturnUrl=%2F"), HttpWebRequest)
        request.AllowAutoRedirect = False
        request.Method = "POST"
        request.CookieContainer = Cookies
        request.ContentType = "application/x-www-form-urlencoded"
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes("UserCode=TESTUSER")
        Using stream As IO.Stream = request.GetRequestStream()
            stream.Write(bytes, 0, bytes.Length)
        End Using
        Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
            If response.StatusCode <> HttpStatusCode.Found Then Throw New InvalidOperationException("Sign-in failed: " & response.StatusCode)
        End Using
        SignedIn = True
    End Sub
End Module
