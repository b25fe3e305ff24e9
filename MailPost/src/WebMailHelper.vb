' Sends mail through the static System.Web.Mail.SmtpMail, with one MailMessage held for the life
' of each helper. Every SendEmail overload ends in the one taking an Object() of attachments,
' which copies its arguments onto that message, sets the process-wide server name and sends. The
' overloads taking file paths first wrap each existing file in a MailAttachment. Because sends on
' one instance share the message, they must not overlap.
Imports System.Web.Mail
Imports System.IO

Public Class WebMailHelper
#Region "封包"
    ''' <summary>
    ''' Lives as long as the helper, so authentication fields added by the three-argument
    ''' constructor apply to every send.
    ''' </summary>
    Dim mailObj As New System.Web.Mail.MailMessage()
    Dim SmtpServerName As String
    ''' <param name="smtpServer">SMTP Server</param>
    Public Sub New(ByVal smtpServer As String)
        ' SmtpServer is shared by the process, so each send sets it to this helper's server.
        SmtpServerName = smtpServer
    End Sub

    ''' <param name="smtpServer">SMTP Server</param>
    ''' <param name="sendusername">寄信人的使用者帳號</param>
    ''' <param name="sendpassword">寄信人的密碼</param>
    Public Sub New(ByVal smtpServer As String, ByVal sendusername As String, ByVal sendpassword As String)
        ' These CDO fields turn on basic SMTP authentication for this message object only.
        mailObj.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "1") '加入系統欄位
        mailObj.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", sendusername) '傳送者帳號
        mailObj.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", sendpassword) '密碼
        SmtpServerName = smtpServer
    End Sub
#End Region

#Region "寄信(Text/Html)-發信人,收件人,主旨,內容,是否HTML格式"
    ''' <summary>
    ''' The typed Nothing makes the call bind to the Object() overload with no attachments instead
    ''' of the String() one.
    ''' </summary>
    Public Sub SendEmail(ByVal from As String, ByVal [to] As String, ByVal subject As String, ByVal body As String, ByVal BodyFormat As System.Web.Mail.MailFormat)
        SendEmail(from, [to], subject, body, BodyFormat, System.Web.Mail.MailPriority.Normal, CType(Nothing, Object()), "", "")
    End Sub

    Public Sub SendEmail(ByVal from As String, ByVal [to] As String, ByVal subject As String, ByVal body As String, ByVal BodyFormat As System.Web.Mail.MailFormat, ByVal files As String(), Optional ByVal Cc As String = "", Optional ByVal Bcc As String = "")
        ' Sized to all paths, so missing files leave Nothing slots at the end: paths a, b
        ' (missing), c give {a, c, Nothing}. An empty array gives no attachments.
        Dim MailAttachment(files.Length - 1) As Object
        Dim i As Integer = 0
        For Each ff As String In files
            If System.IO.File.Exists(ff) Then
                MailAttachment(i) = New System.Web.Mail.MailAttachment(ff)

                i = i + 1
            End If
        Next

        SendEmail(from, [to], subject, body, BodyFormat, System.Web.Mail.MailPriority.Normal, MailAttachment, Cc, Bcc)
    End Sub


    Public Sub SendEmail(ByVal from As String, ByVal [to] As String, ByVal subject As String, ByVal body As String, ByVal BodyFormat As System.Web.Mail.MailFormat, ByVal mailPriority As System.Web.Mail.MailPriority, ByVal files As String(), Optional ByVal Cc As String = "", Optional ByVal Bcc As String = "")
        Dim MailAttachment(files.Length - 1) As Object
        Dim i As Integer = 0
        For Each ff As String In files
            If System.IO.File.Exists(ff) Then
                MailAttachment(i) = New System.Web.Mail.MailAttachment(ff)

                i = i + 1
            End If
        Next

        SendEmail(from, [to], subject, body, BodyFormat, mailPriority, MailAttachment, Cc, Bcc)
    End Sub

    Public Sub SendEmail(ByVal from As String, ByVal [to] As String, ByVal subject As String, ByVal body As String, ByVal BodyFormat As System.Web.Mail.MailFormat, ByVal mailPriority As System.Web.Mail.MailPriority, Optional ByVal MailAttachment As Object() = Nothing, Optional ByVal Cc As String = "", Optional ByVal Bcc As String = "")

        With mailObj
            .To = [to]
            .From = from
            .Subject = subject
            .Body = body
            .BodyFormat = BodyFormat
            .Priority = mailPriority
            ' Cc and Bcc are set only when an "@" appears after the first character, so the
            ' default "" leaves them unset. The message is reused, so an earlier send's Cc, Bcc
            ' and attachments are cleared first.
            .Cc = If(Cc.IndexOf("@") > 0, Cc, Nothing)
            .Bcc = If(Bcc.IndexOf("@") > 0, Bcc, Nothing)
            .Attachments.Clear()
            If MailAttachment IsNot Nothing Then
                For Each o In MailAttachment
                    ' Skips the Nothing slots left by the path overloads; any other element is
                    ' added as it is.
                    If o IsNot Nothing Then .Attachments.Add(o)
                Next
            End If
        End With

        System.Web.Mail.SmtpMail.SmtpServer = SmtpServerName
        ' Send takes the server from the static property set just above, not from the message, so
        ' the server must be set before this call.
        System.Web.Mail.SmtpMail.Send(mailObj)
    End Sub

#End Region

End Class
