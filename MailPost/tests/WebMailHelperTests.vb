''' <summary>
''' Tests WebMailHelper against an SmtpStandIn: a semicolon-separated To string must reach every
''' address, and a reused helper must not carry one send's Cc or attachments into the next.
''' </summary>
Public Class WebMailHelperTests

    <Fact>
    Public Sub SendEmail_ToAsOneString()
        Using smtp As New SmtpStandIn()
            Call New WebMailHelper(smtp.Host).SendEmail("shop@example.com", "ming@example.com;mei@example.com", "s", "b", Web.Mail.MailFormat.Text)

            Assert.Equal({"mei@example.com", "ming@example.com"}, SmtpStandIn.Recipients(smtp.Messages().Single()))
        End Using
    End Sub

    <Fact>
    Public Sub SendEmail_SecondSendDropsFirstCcAndFiles()
        Dim present As String = Path.GetTempFileName()
        Using smtp As New SmtpStandIn()
            Dim helper As New WebMailHelper(smtp.Host)
            helper.SendEmail("shop@example.com", "ming@example.com", "first", "b", Web.Mail.MailFormat.Text, {present}, "cc@example.com")
            helper.SendEmail("shop@example.com", "mei@example.com", "second", "b", Web.Mail.MailFormat.Text)

            Dim second As String = smtp.Messages().Single(Function(m) m.Contains("Subject: second"))
            Assert.Equal({"mei@example.com"}, SmtpStandIn.Recipients(second))
            ' The attachment's file name must not appear anywhere in the raw text of the second
            ' message.
            Assert.DoesNotContain(Path.GetFileName(present), second)
        End Using
        File.Delete(present)
    End Sub

End Class
