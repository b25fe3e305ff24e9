Public Class WebMailHelperTests

    <Fact>
    Public Sub SendEmail_ToAsOneString()
        Using smtp As New SmtpStandIn()
            Call New WebMailHelper(smtp.Host).SendEmail("shop@example.com", "ming@example.com;mei@example.com", "s", "b", Web.Mail.MailFormat.Text)

            Assert.Equal({"mei@example.com", "ming@example.com"}, SmtpStandIn.Recipients(smtp.Messages().Single()))
        End Using
    End Sub

End Class
