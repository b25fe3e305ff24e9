''' <summary>
''' Tests MailHelper end to end. Each test starts its own SmtpStandIn, sends through a MailHelper
''' aimed at its host and reads back the raw messages the server saved. Envelope recipients come
''' from SmtpStandIn.Recipients, and headers and parts are matched with regular expressions.
''' Disposing the SmtpStandIn stops the server and deletes its folder, so every assertion runs
''' inside the Using block.
''' </summary>
Public Class MailHelperTests

    <Fact>
    Public Sub SendEmail_ReadsNamedAndSeparatedRecipients_SkipsCcAndBccWithoutAt()
        Using smtp As New SmtpStandIn()
            ' The To list mixes a display-name entry, a bare address and a trailing semicolon,
            ' while Cc and Bcc hold an entry without "@" and empty entries; the expected
            ' recipients show all of these are dropped.
            Call New MailHelper(smtp.Host).SendEmail("shop@example.com", "Ming <ming@example.com>;mei@example.com;", "s", "b", False, New String() {}, "cc@example.com;nobody", "bcc@example.com;;")

            Dim msg As String = smtp.Messages().Single()
            Assert.Equal({"bcc@example.com", "cc@example.com", "mei@example.com", "ming@example.com"}, SmtpStandIn.Recipients(msg))
            ' The quotes around the name and the angle bracket before the second address are
            ' optional in the pattern, so either header formatting passes.
            Assert.Matches("(?m)^To: ""?Ming""? <ming@example.com>, <?mei@example.com", msg)
        End Using
    End Sub

    <Fact>
    Public Sub SendEmail_SkipsMissingFiles()
        Dim present As String = Path.GetTempFileName()
        Using smtp As New SmtpStandIn()
            Call New MailHelper(smtp.Host).SendEmail("shop@example.com", "ming@example.com", "s", "b", False, {"/nonexistent/missing.txt", present})

            Dim msg As String = smtp.Messages().Single()
            ' Exactly one attachment part is expected, so the missing path adds nothing and raises
            ' no error.
            Assert.Single(Regex.Matches(msg, "content-disposition: attachment", RegexOptions.IgnoreCase))
            Assert.Contains("filename=" & Path.GetFileName(present), msg)
        End Using
        ' Released once sent.
        File.Open(present, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
        File.Delete(present)
    End Sub

    <Fact>
    Public Sub SendEmail_SecondSendGoesOnlyToItsOwnRecipients()
        Using smtp As New SmtpStandIn()
            Dim helper As New MailHelper(smtp.Host)
            helper.SendEmail("shop@example.com", "ming@example.com", "first", "b", False)
            helper.SendEmail("shop@example.com", "mei@example.com", "second", "b", False)

            ' The message is picked by subject because Messages returns files in directory listing
            ' order.
            Dim second As String = smtp.Messages().Single(Function(m) m.Contains("Subject: second"))
            Assert.Equal({"mei@example.com"}, SmtpStandIn.Recipients(second))
        End Using
    End Sub

    <Fact>
    Public Sub SendEmailIncludeImages_EmbedsEachPictureOnce_LeavesMissingFile()
        Dim port As Integer
        ' Binding to port 0 lets the system choose a free port, and the probe is stopped so that
        ' HttpListener can take that port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim web As New HttpListener()
        web.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
        web.Start()
        Threading.Tasks.Task.Run(Sub()
                                     Do
                                         Dim ctx As HttpListenerContext = web.GetContext()
                                         Dim gif As Byte() = Convert.FromBase64String("R0lGODlhAQABAIAAAAAAAP///yH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==")
                                         ctx.Response.OutputStream.Write(gif, 0, gif.Length)
                                         ctx.Response.Close()
                                     Loop
                                 End Sub)
        Dim a As String = String.Format("http://127.0.0.1:{0}/pic/a.gif", port)
        Dim b As String = String.Format("http://127.0.0.1:{0}/pic/b.gif", port)
        ' The repeated a URL must reuse its first cid, and the C:\nope source must stay as
        ' written.
        Dim html As String = String.Format("<img src=""{0}""><img src=""{1}""><img src=""{0}""><img src=""C:\nope\missing.gif"">", a, b)
        ' src in single quotes or none, over https (served by the listener above), a local file that
        ' another send holds open (":\" marks a full path), and no src.
        Dim site As String = String.Format("://127.0.0.1:{0}/pic/", port)
        ' Only URLs under this exact https prefix go through HttpsAsHttp, so e.gif is fetched from
        ' the plain-http listener above.
        WebRequest.RegisterPrefix("https" & site, New HttpsAsHttp())
        ' On the Linux host that runs aiosmtpd, ":" and "\" are ordinary file name characters, so
        ' this is a single file in the temp folder.
        Dim pic As String = Path.GetTempPath() & "mailpost:\" & port & ".gif"
        File.WriteAllText(pic, "GIF89a")
        html &= String.Format("<img src='http{0}c.gif'><img src=http{0}d.gif alt=""d""><img src=""https{0}e.gif""><img src=""{1}""><img alt=""x"">", site, pic)

        Using smtp As New SmtpStandIn(), held As FileStream = File.OpenRead(pic)
            Call New MailHelper(smtp.Host).SendEmailIncludeImages("shop@example.com", "ming@example.com;", "s", html, True, Net.Mail.MailPriority.Normal)

            ' The HTML parts are quoted-printable: undo soft line breaks and "=3D".
            Dim msg As String = Regex.Replace(smtp.Messages().Single(), "=\r?\n", "").Replace("=3D", "=")
            ' Ids are numbered in order of first appearance and padded to eight digits, and each
            ' src keeps its original quoting.
            Assert.Contains("<img src=""cid:i00000001""><img src=""cid:i00000002""><img src=""cid:i00000001""><img src=""C:\nope\missing.gif""><img src='cid:i00000003'><img src=cid:i00000004 alt=""d""><img src=""cid:i00000005""><img src=""cid:i00000006""><img alt=""x"">", msg)
            ' Six Content-ID headers for seven fetched sources confirm that the repeated picture
            ' is attached only once.
            Assert.Equal({"<i00000001>", "<i00000002>", "<i00000003>", "<i00000004>", "<i00000005>", "<i00000006>"}, Regex.Matches(msg, "^content-id: (.*?)\r?$", RegexOptions.IgnoreCase Or RegexOptions.Multiline).Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
        End Using
        web.Stop()
        File.Delete(pic)
    End Sub

    Class HttpsAsHttp
        Implements IWebRequestCreate
        Public Function Create(ByVal uri As Uri) As WebRequest Implements IWebRequestCreate.Create
            Return WebRequest.CreateDefault(New Uri("http" & uri.AbsoluteUri.Substring(5)))
        End Function
    End Class

End Class
