Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

''' <summary>
''' A started shop of its own for a test class: a copy of the web root with a fresh database made
''' from App_Data/schema.sql, served by the README's start.sh on free ports, with its own mail
''' stand-in on a loopback address of its own.
''' </summary>
Public Class Shop
    Implements IDisposable

    ''' <summary>
    ''' Found by walking up from the test binaries' folder to the first folder that holds start.sh.
    ''' </summary>
    Public ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' WebRoot is the www folder and run its sibling inside one rcshop- temp folder made for each
    ''' Shop; run holds the logs and mail.
    ''' </summary>
    Public ReadOnly WebRoot As String
    Public ReadOnly BaseUrl As String
    Private ReadOnly run As String
    ''' <summary>
    ''' Passed to start.sh and stop.sh alike, so both act on this instance's ports and folders.
    ''' </summary>
    Private ReadOnly env As New Dictionary(Of String, String)

    Public Sub New()
        ' GUID format "N" gives 32 hex digits with no hyphens, making the folder unique for each
        ' Shop.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "rcshop-" & Guid.NewGuid().ToString("N"))
        WebRoot = Path.Combine(dir, "www")
        run = Path.Combine(dir, "run")
        ' The copy leaves out the database file, so no data from the source tree reaches this
        ' instance.
        CopyTree(Path.Combine(Root, "RainbowCart", "src"), WebRoot)
        ' Separate free ports for the site and the licence service; FCGI_PORT below takes a third.
        Dim port As Integer = FreePort(), licence As Integer = FreePort()
        Dim config As String = Path.Combine(WebRoot, "web.config")
        File.WriteAllText(config, File.ReadAllText(config).Replace("127.0.0.1:8091", "127.0.0.1:" & licence))
        Dim mailHost As String = FreeMailHost()
        env("WEBROOT") = WebRoot : env("RUN") = run : env("NO_BUILD") = "1"
        env("PORT") = port : env("FCGI_PORT") = FreePort() : env("LICENCE_PORT") = licence : env("MAIL_HOST") = mailHost
        BaseUrl = "http://127.0.0.1:" & port & "/"
        ' start.sh must exit with 0, or Script throws and the fixture is never built.
        Script("start.sh")
        ' This update has to follow start.sh, because the database file is not copied and only
        ' exists once the script has made it.
        Exec("update config set config_value=? where config_variable='SMTPServer'", mailHost)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped before its folders are deleted. A delete that fails with
        ' IOException leaves the temp folder behind instead of failing disposal.
        Script("stop.sh")
        Try
            ' The parent of WebRoot is the rcshop- folder, so www and run go together.
            Directory.Delete(Path.GetDirectoryName(WebRoot), True)
        Catch ex As IOException
        End Try
    End Sub

    Public Function NewBrowser() As Browser
        Return New Browser(Me)
    End Function

    Public Function NewAdmin() As Browser
        Dim b As Browser = NewBrowser()
        b.AdminSignIn()
        Return b
    End Function

    ''' <summary>Runs SQL on the shop's database; ? marks take args in order.</summary>
    Public Function Exec(ByVal sql As String, ByVal ParamArray args() As Object) As Integer
        ' Each call opens its own connection and disposes it; the result is the number of rows
        ' changed.
        Using cn As SqliteConnection = Open(), cmd As SqliteCommand = Command(cn, sql, args)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, Nothing when there is no row, and DBNull for a
    ''' null column. SQLite integers come back as Long, which is why the tests compare with 0L.
    ''' </summary>
    Public Function Scalar(ByVal sql As String, ByVal ParamArray args() As Object) As Object
        Using cn As SqliteConnection = Open(), cmd As SqliteCommand = Command(cn, sql, args)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Each message the mail stand-in kept, with its encoded parts decoded.</summary>
    Public Function Mails() As List(Of String)
        Dim result As New List(Of String)
        ' Files are taken oldest first by write time; when the folder is missing, nothing has been
        ' received and the list is empty.
        Dim folder As String = Path.Combine(run, "mail", "new")
        If Not Directory.Exists(folder) Then Return result
        For Each f As String In Directory.GetFiles(folder).OrderBy(Function(x) File.GetLastWriteTimeUtc(x))
            result.Add(Decode(File.ReadAllText(f)))
        Next
        Return result
    End Function

    Private Shared Function Decode(ByVal raw As String) As String
        ' RFC 2047 encoded words of the form =?charset?B?data?= are replaced in place by their
        ' text in the named charset.
        Dim text As String = Regex.Replace(raw, "=\?([^?]+)\?[Bb]\?([^?]*)\?=", Function(m) Encoding.GetEncoding(m.Groups(1).Value).GetString(Convert.FromBase64String(m.Groups(2).Value)))
        ' Each part marked base64 has its remaining headers skipped up to the blank line, its
        ' base64 lines joined without whitespace, and the result decoded as UTF-8. That text is
        ' appended after the raw message, so Contains can match either.
        For Each m As Match In Regex.Matches(raw, "base64\r?\n(?:[^\r\n]+\r?\n)*?\r?\n((?:[A-Za-z0-9+/=]+\r?\n?)+)")
            text &= vbLf & Encoding.UTF8.GetString(Convert.FromBase64String(Regex.Replace(m.Groups(1).Value, "\s", "")))
        Next
        Return text
    End Function

    Private Function Open() As SqliteConnection
        ' WAL journaling lets the tests read while the server holds the database, and Default
        ' Timeout lets a call wait for a lock instead of failing at once.
        Dim cn As New SqliteConnection("Data Source=" & Path.Combine(WebRoot, "App_Data", "my#shop.mdb") & ";Default Timeout=30;Journal Mode=Wal")
        cn.Open()
        Return cn
    End Function

    ''' <summary>
    ''' Parameters have no names: each ? takes the next value of args in order, so the counts must
    ''' match.
    ''' </summary>
    Private Shared Function Command(ByVal cn As SqliteConnection, ByVal sql As String, ByVal args() As Object) As SqliteCommand
        Dim cmd As New SqliteCommand(sql, cn)
        For Each a As Object In args
            cmd.Parameters.Add(New SqliteParameter() With {.Value = a})
        Next
        Return cmd
    End Function

    Private Sub Script(ByVal name As String)
        Dim info As New ProcessStartInfo("bash", Path.Combine(Root, name)) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        For Each kv In env
            info.EnvironmentVariables(kv.Key) = kv.Value
        Next
        Using p As Process = Process.Start(info)
            ' stdout is read to its end before stderr, and both go into the exception text when
            ' the exit code is not 0.
            Dim output As String = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(name & " failed: " & output)
        End Using
    End Sub

    Private Shared Function FindRoot() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        ' TrimEnd is needed because GetDirectoryName of a path ending in "/" returns the same
        ' folder. For example, "/x/tests/bin/Debug/" becomes "/x/tests/bin/Debug" and then
        ' "/x/tests/bin".
        Do Until File.Exists(Path.Combine(d, "start.sh"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        Loop
        Return d
    End Function

    Private Shared Sub CopyTree(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each f As String In Directory.GetFiles(source)
            ' Source .vb files and the database are skipped; Contains matches the database name
            ' anywhere in the path.
            If Not f.EndsWith(".vb") AndAlso Not f.Contains("my#shop.mdb") Then File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        For Each d As String In Directory.GetDirectories(source)
            ' obj folders are not copied.
            If Path.GetFileName(d) <> "obj" Then CopyTree(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 makes the system choose a free port, which is read back and released so the
        ' server can bind it.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Private Shared Function FreeMailHost() As String
        Dim rnd As New Random()
        Do
            Dim host As String = "127.0.0." & rnd.Next(2, 250)
            Try
                Using c As New TcpClient(host, 25)
                End Using
            Catch ex As SocketException
                Return host
            End Try
        Loop
    End Function
End Class

''' <summary>A visitor with a cookie jar, as a browser would keep one.</summary>
Public Class Browser
    Private ReadOnly shop As Shop
    Private ReadOnly client As HttpClient
    ''' <summary>
    ''' The address of the last request after redirects, which the tests check for error codes and
    ''' landing pages.
    ''' </summary>
    Public LastUrl As String

    Friend Sub New(ByVal shop As Shop)
        Me.shop = shop
        ' Each Browser has its own HttpClient and cookie container, so each holds a separate
        ' session; redirects are followed.
        client = New HttpClient(New HttpClientHandler() With {.CookieContainer = New CookieContainer(), .AllowAutoRedirect = True})
        client.Timeout = TimeSpan.FromSeconds(120)
    End Sub

    Public Function [Get](ByVal path As String) As String
        ' .Result blocks until the response arrives.
        Return Text(client.GetAsync(shop.BaseUrl & path).Result)
    End Function

    ''' <summary>Posts name, value, name, value, ... as a form.</summary>
    Public Function Post(ByVal path As String, ByVal ParamArray fields() As String) As String
        Dim pairs As New List(Of KeyValuePair(Of String, String))
        ' Fields come in pairs, so an odd count fails on the missing value. Names may repeat, as
        ' ProductList does for each cart line.
        For i As Integer = 0 To fields.Length - 1 Step 2
            pairs.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Return Text(client.PostAsync(shop.BaseUrl & path, New FormUrlEncodedContent(pairs)).Result)
    End Function

    ''' <summary>Posts name, value, ... and one file as multipart/form-data, as a form with a file field does.</summary>
    Public Function PostFile(ByVal path As String, ByVal fileField As String, ByVal fileName As String, ByVal data() As Byte, ByVal ParamArray fields() As String) As String
        Dim form As New MultipartFormDataContent()
        For i As Integer = 0 To fields.Length - 1 Step 2
            ' Each text field becomes its own form-data part named by its Content-Disposition
            ' header.
            Dim part As New StringContent(fields(i + 1))
            part.Headers.Add("Content-Disposition", "form-data; name=""" & fields(i) & """")
            form.Add(part)
        Next
        Dim file As New ByteArrayContent(data)
        file.Headers.Add("Content-Disposition", "form-data; name=""" & fileField & """; filename=""" & fileName & """")
        form.Add(file)
        Return Text(client.PostAsync(shop.BaseUrl & path, form).Result)
    End Function

    ''' <summary>A Web Forms page's hidden fields (view state and the like) as name, value, ...</summary>
    Public Shared Function HiddenFields(ByVal page As String) As String()
        Dim fields As New List(Of String)
        ' Matches only inputs whose attributes appear in exactly this order: type, name, id,
        ' value. Hidden inputs written another way are missed.
        For Each m As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            fields.AddRange({m.Groups(1).Value, m.Groups(2).Value})
        Next
        Return fields.ToArray()
    End Function

    Public Function Bytes(ByVal path As String) As Byte()
        Return client.GetByteArrayAsync(shop.BaseUrl & path).Result
    End Function

    Private Function Text(ByVal r As HttpResponseMessage) As String
        ' After redirects, RequestMessage is the final request, so LastUrl is where the visitor
        ' ended up.
        LastUrl = r.RequestMessage.RequestUri.ToString()
        ' The body is read as UTF-8 whatever charset the response declares.
        Return Encoding.UTF8.GetString(r.Content.ReadAsByteArrayAsync().Result)
    End Function

    ''' <summary>
    ''' Reads the code from verifycode.aspx's picture as a person reads it: each of the four 10x10
    ''' glyphs is matched against the page's own bit patterns, a light pixel being a 1.
    ''' </summary>
    Public Function ReadVerifyCode() As String
        Dim bmp() As Byte = Bytes("verifycode.aspx")
        ' The patterns are read from the page's source, from lines of the form s(n) = "…100
        ' bits…"; group 1 is the index and group 2 the bits.
        Dim patterns = Regex.Matches(File.ReadAllText(Path.Combine(shop.Root, "RainbowCart", "src", "verifycode.aspx.vb")), "s\((\d+)\) = ""([01]{100})""")
        Dim code As String = ""
        For glyph As Integer = 0 To 3
            Dim bits As New StringBuilder()
            For row As Integer = 0 To 9
                For col As Integer = 0 To 9
                    ' Rows are counted from the bottom (9 - row), with 120 bytes per row for four
                    ' 10-pixel glyphs at three bytes each. For glyph 1, row 0, col 0: 54 + 9 × 120
                    ' + 10 × 3 = 1164.
                    Dim p As Integer = 54 + (9 - row) * 120 + (glyph * 10 + col) * 3
                    ' A pixel counts as 1 only when all three of its bytes equal &HEB.
                    bits.Append(If(bmp(p) = &HEB AndAlso bmp(p + 1) = &HEB AndAlso bmp(p + 2) = &HEB, "1", "0"))
                Next
            Next
            ' The pattern with the fewest differing bits wins; on a tie, OrderBy keeps file order,
            ' so the first one listed is taken.
            Dim best = patterns.Cast(Of Match)().OrderBy(Function(m) Enumerable.Range(0, 100).Count(Function(i) m.Groups(2).Value(i) <> bits(i))).First()
            ' The pattern's index picks a character, for example s(11) gives "B".
            code &= "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"(CInt(best.Groups(1).Value))
        Next
        Return code
    End Function

    ''' <summary>Signs a member in through the header's form with the code read from the picture.</summary>
    Public Function SignIn(ByVal userid As String, ByVal password As String) As String
        ' Reading the code first loads a new picture, so the session's code is the one sent.
        Return Post("UserLogin.aspx", "userid", userid, "password", password, "verifycode", ReadVerifyCode(), "UserLogin", "True")
    End Function

    Public Function AdminSignIn(Optional ByVal username As String = "admin", Optional ByVal password As String = "admin") As String
        ' Same as SignIn, but on the admin login form.
        Return Post("admin/admin_login.aspx", "username", username, "password", password, "verifycode", ReadVerifyCode(), "btnLogin", "登入")
    End Function
End Class
