' Sends three messages through the SMTP host given as the first argument (default 127.0.0.1, port 25).
' The second argument is the URL of a picture that the HTML message embeds.
Module Program
    Sub Main(ByVal args As String())
        Dim host As String = If(args.Length > 0, args(0), "127.0.0.1")
        Dim picture As String = If(args.Length > 1, args(1), "http://127.0.0.1:8080/pic/none.gif")

        Dim file As String = Path.Combine(Path.GetTempPath(), "mailpost-example.txt")
        System.IO.File.WriteAllText(file, "MailPost example attachment")
        Call New MailHelper(host).SendEmail("shop@example.com", "王小明 <ming@example.com>", "MailPost text", "Hello from MailHelper.", False, {file}, "cc@example.com")
        Console.WriteLine("MailHelper.SendEmail via {0}: to 王小明 <ming@example.com>, cc cc@example.com, attachment {1}", host, file)

        Dim html As String = String.Format("<p>Picture:</p><img src=""{0}"">", picture)
        Call New MailHelper(host).SendEmailIncludeImages("shop@example.com", "ming@example.com", "MailPost picture", html, True, Net.Mail.MailPriority.Normal)
        Console.WriteLine("MailHelper.SendEmailIncludeImages via {0}: to ming@example.com, {1} embedded as cid:i00000001", host, picture)

        Call New WebMailHelper(host).SendEmail("shop@example.com", "ming@example.com;mei@example.com", "MailPost web mail", "Hello from WebMailHelper.", Web.Mail.MailFormat.Text)
        Console.WriteLine("WebMailHelper.SendEmail via {0}: to ming@example.com;mei@example.com", host)
    End Sub
End Module
