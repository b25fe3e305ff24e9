''' <summary>
''' The mail stand-in: Debian's aiosmtpd on a free 127.0.0.x:25, saving each message into a temp Maildir.
''' </summary>
Public Class SmtpStandIn
    Implements IDisposable

    Public ReadOnly Host As String
    ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "mailpost-" & Guid.NewGuid().ToString("N"))
    ReadOnly server As Diagnostics.Process

    Public Sub New()
        ' Seeding from a new Guid keeps instances created at the same moment from drawing the same
        ' sequence.
        Dim rnd As New Random(Guid.NewGuid().GetHashCode())
        Do
            Host = "127.0.0." & rnd.Next(2, 251)
        Loop While CanConnect()
        server = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("/usr/bin/python3",
            String.Format("-m aiosmtpd -n -l {0}:25 -c aiosmtpd.handlers.Mailbox {1}", Host, dir)) With {.UseShellExecute = False})
        ' Polls every 100 ms for up to 15 seconds and fails early if the process has exited.
        Dim deadline As Date = Now.AddSeconds(15)
        Do Until CanConnect()
            If Now > deadline OrElse server.HasExited Then Throw New Exception("aiosmtpd did not start on " & Host)
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    Private Function CanConnect() As Boolean
        Try
            Using c As New Sockets.TcpClient(Host, 25)
                Return True
            End Using
        Catch ex As Sockets.SocketException
            Return False
        End Try
    End Function

    ''' <summary>Raw text of the received messages.</summary>
    Public Function Messages() As String()
        Return New DirectoryInfo(Path.Combine(dir, "new")).GetFiles().Select(Function(f) File.ReadAllText(f.FullName)).ToArray()
    End Function

    ''' <summary>The envelope recipients of a message, sorted.</summary>
    Public Shared Function Recipients(ByVal message As String) As String()
        ' Takes the first X-RcptTo line, splits it on ", " and sorts, e.g. "b@x, a@x" gives {a@x,
        ' b@x}; Trim removes the CR left by CRLF lines.
        Return Regex.Match(message, "^X-RcptTo: (.*)$", RegexOptions.Multiline).Groups(1).Value.Trim().Split({", "}, StringSplitOptions.None).OrderBy(Function(s) s).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is stopped before its folder is deleted.
        server.Kill()
        server.WaitForExit()
        Directory.Delete(dir, True)
    End Sub
End Class
