Imports System.Net.Mail
Imports System.IO
Imports System.Text.RegularExpressions


''' <summary>
''' Wraps one SMTP client per instance. Every send builds a new mailObj with its own recipients
''' and attachments.
''' </summary>
Public Class MailHelper

#Region "封包"
    ''' <summary>
    ''' Created anew by each send, so nothing that an earlier send added goes out again.
    ''' </summary>
    Dim mailObj As System.Net.Mail.MailMessage
    Dim SmtpMail As SmtpClient

    Public Sub New(ByVal smtpServer As String)
        SmtpMail = New SmtpClient(smtpServer)
    End Sub

    ''' <summary>
    ''' Credentials are set on the client, so they apply to every send through this instance.
    ''' </summary>
    Public Sub New(ByVal smtpServer As String, ByVal sendusername As String, ByVal sendpassword As String)
        SmtpMail = New SmtpClient(smtpServer)
        SmtpMail.Credentials = New System.Net.NetworkCredential(sendusername, sendpassword)
    End Sub
#End Region

#Region "寄信(Text/Html)-發信人,收件人,主旨,內容,是否HTML格式"
    ''' <param name="from">發信人</param>
    ''' <param name="to">收件人</param>
    ''' <param name="subject">主旨</param>
    ''' <param name="body">內容</param>
    ''' <param name="IsBodyHtml">是否為Html格式</param>
    Public Sub SendEmail(ByVal from As String, ByVal [to] As String, ByVal subject As String, ByVal body As String, ByVal IsBodyHtml As Boolean)
        ' The cast selects the overload that takes Object() attachments. A bare Nothing would also
        ' fit the overload that takes a String() file list.
        SendEmail(from, [to], subject, body, IsBodyHtml, System.Net.Mail.MailPriority.Normal, CType(Nothing, Object()), "", "")
    End Sub

    ''' <param name="from">發信人</param>
    ''' <param name="to">收件人</param>
    ''' <param name="subject">主旨</param>
    ''' <param name="body">內容</param>
    ''' <param name="IsBodyHtml">是否為Html格式</param>
    ''' <param name="files">附件檔</param>
    ''' <param name="Cc">副本</param>
    ''' <param name="Bcc">密件副本</param>
    Public Sub SendEmail(ByVal from As String, ByVal [to] As String, ByVal subject As String, ByVal body As String, ByVal IsBodyHtml As Boolean, ByVal files As String(), Optional ByVal Cc As String = "", Optional ByVal Bcc As String = "")
        ' Sized to the file count. Missing files are skipped and leave Nothing at the end, e.g.
        ' three paths with one missing give two attachments and one Nothing slot.
        Dim MailAttachment(files.Length - 1) As Object
        Dim i As Integer = 0
        For Each ff As String In files
            If System.IO.File.Exists(ff) Then
                MailAttachment(i) = New Attachment(ff)
                i = i + 1
            End If
        Next

        SendEmail(from, [to], subject, body, IsBodyHtml, MailPriority.Normal, MailAttachment, Cc, Bcc)
    End Sub


    ''' <param name="from">發信人</param>
    ''' <param name="to">收件人</param>
    ''' <param name="subject">主旨</param>
    ''' <param name="body">內容</param>
    ''' <param name="IsBodyHtml">是否為Html格式</param>
    ''' <param name="mailPriority">信件優先權</param>
    ''' <param name="files">附件檔</param>
    ''' <param name="Cc">副本</param>
    ''' <param name="Bcc">密件副本</param>
    Public Sub SendEmail(ByVal from As String, ByVal [to] As String, ByVal subject As String, ByVal body As String, ByVal IsBodyHtml As Boolean, ByVal mailPriority As System.Net.Mail.MailPriority, ByVal files As String(), Optional ByVal Cc As String = "", Optional ByVal Bcc As String = "")
        Dim MailAttachment(files.Length - 1) As Object
        Dim i As Integer = 0
        For Each ff As String In files
            If System.IO.File.Exists(ff) Then
                MailAttachment(i) = New Attachment(ff)
                i = i + 1
            End If
        Next

        SendEmail(from, [to], subject, body, IsBodyHtml, mailPriority, MailAttachment, Cc, Bcc)
    End Sub

    ''' <param name="from">發信人</param>
    ''' <param name="to">收件人</param>
    ''' <param name="subject">主旨</param>
    ''' <param name="body">內容</param>
    ''' <param name="IsBodyHtml">是否為Html格式</param>
    ''' <param name="mailPriority">信件優先權</param>
    ''' <param name="MailAttachment">附件檔(程式內決定是否可以傳入)</param>
    ''' <param name="Cc">副本</param>
    ''' <param name="Bcc">密件副本</param>
    Public Sub SendEmail(ByVal from As String, ByVal [to] As String, ByVal subject As String, ByVal body As String, ByVal IsBodyHtml As Boolean, ByVal mailPriority As System.Net.Mail.MailPriority, Optional ByVal MailAttachment As Object() = Nothing, Optional ByVal Cc As String = "", Optional ByVal Bcc As String = "")

        mailObj = New System.Net.Mail.MailMessage()
        With mailObj
            ' Recipients are separated by ";". An entry like "Name <a@b>" becomes address "a@b"
            ' with display name "Name". Empty pieces, e.g. from a trailing ";", are skipped.
            For Each str As String In [to].Split(";")
                ' Only a "<" after the first character marks a display name. An entry starting
                ' with "<" is added as it stands.
                If str.IndexOf("<") > 0 Then
                    Dim EmailName As String = Regex.Replace(str, "<.+", "").Trim
                    Dim EmailAdd As String = Regex.Match(str, "<[^>]*").Value.Replace("<", "")
                    Dim sendTo As New System.Net.Mail.MailAddress(EmailAdd, EmailName)
                    .To.Add(sendTo)
                ElseIf str.Trim <> "" Then
                    .To.Add(str.Trim)
                End If
            Next

            .From = New System.Net.Mail.MailAddress(from)
            .Subject = subject
            .Body = body
            .IsBodyHtml = IsBodyHtml
            .Priority = mailPriority
            ' Entries need an "@" after the first character, so the default "" and empty pieces
            ' from a trailing ";" add nothing.
            For Each strCC As String In Cc.Split(";")
                If strCC.IndexOf("@") > 0 Then .CC.Add(strCC.Trim)
            Next
            For Each strBcc As String In Bcc.Split(";")
                If strBcc.IndexOf("@") > 0 Then .Bcc.Add(strBcc.Trim)
            Next
            If MailAttachment IsNot Nothing Then
                For Each o As Object In MailAttachment
                    ' Skips the Nothing slots left for missing files.
                    If o IsNot Nothing Then .Attachments.Add(CType(o, System.Net.Mail.Attachment))
                Next
            End If
        End With

        ' The attachments are disposed by hand, since Mono's MailMessage.Dispose leaves their files
        ' open.
        Try
            SmtpMail.Send(mailObj)
        Finally
            mailObj.Attachments.Dispose()
        End Try

    End Sub
#End Region

#Region "信件內圖片解析(與HTML混排)並發信"

    Public Sub SendEmailIncludeImages(ByVal from As String, ByVal [to] As String, ByVal subject As String, ByVal body As String, ByVal IsBodyHtml As Boolean, ByVal mailPriority As System.Net.Mail.MailPriority, Optional ByVal MailAttachment As Object() = Nothing, Optional ByVal Cc As String = "", Optional ByVal Bcc As String = "")

        '↓↓←因應信件內混排HTML區域增加的程式段
        If Not Reg.IsAuthed Then
            Throw New System.Exception("註冊資訊不符，請先輸入 Reg.RegCode、Reg.RegName 註冊資料或洽弈飛資訊 http://jalroNex.Net")
        End If
        Dim ResourcesList As New ArrayList

        mailObj = New System.Net.Mail.MailMessage()
        With mailObj
            For Each str As String In [to].Split(";")
                If str.IndexOf("<") > 0 Then
                    Dim EmailName As String = Regex.Replace(str, "<.+", "").Trim
                    Dim EmailAdd As String = Regex.Match(str, "<[^>]*").Value.Replace("<", "")
                    Dim sendTo As New System.Net.Mail.MailAddress(EmailAdd, EmailName)
                    .To.Add(sendTo)
                ElseIf str.Trim <> "" Then
                    .To.Add(str.Trim)
                End If
            Next

            .From = New System.Net.Mail.MailAddress(from)
            .Subject = subject
            .Body = body
            .IsBodyHtml = IsBodyHtml
            .Priority = mailPriority

            Dim i As Integer = 1
            ' Matches come from the body as passed in. Replacements below change .Body but not
            ' this list.
            For Each M As Match In Regex.Matches(.Body, "<img[^>]+", RegexOptions.IgnoreCase)
                ' Double-quoted, single-quoted and unquoted src values match. A quoted value keeps
                ' its opening quote and lacks the closing one. A tag without a src value is skipped.
                Dim srcPath As String = Regex.Match(M.Value, "src=(" & Chr(34) & "[^" & Chr(34) & "]+|'[^']+|[^\s'" & Chr(34) & "]+)", RegexOptions.IgnoreCase).Value
                If srcPath = "" Then Continue For
                ' For example, src="img/a.png gives img/a.png after dropping "src=" and the quote.
                Dim filepath As String = srcPath.Substring(4).TrimStart(Chr(34), "'"c)

                ' Once an earlier tag's path has been replaced with its cid, a repeated path is no
                ' longer in .Body, so each image is embedded once.
                If .Body.IndexOf(filepath) > -1 Then
                    Dim ImgPath As String = ""
                    Dim linkImage As System.Net.Mail.LinkedResource = Nothing
                    If filepath.ToLower.StartsWith("http://") OrElse filepath.ToLower.StartsWith("https://") Then
                        ' Get Image from URL. This will raise an Error if the the image was not found
                        Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(filepath)
                        Dim response As System.Net.HttpWebResponse = CType(request.GetResponse(), System.Net.HttpWebResponse)
                        ' Copied into memory: Mono's SmtpClient reads a linked resource's Length,
                        ' which a response stream does not support.
                        Dim input As New MemoryStream()
                        response.GetResponseStream().CopyTo(input)
                        response.Close()
                        input.Position = 0
                        ' Convert it to a LinkedResource which will be used from the
                        ' EMail template to display the image
                        linkImage = New LinkedResource(input)
                    Else
                        ' Paths without a drive separator are mapped through the current web
                        ' request, so outside ASP.NET an absolute path is needed.
                        If filepath.IndexOf(":\") = -1 Then
                            ImgPath = System.Web.HttpContext.Current.Server.MapPath(filepath)
                        Else
                            ImgPath = filepath
                        End If

                        ' A missing file leaves linkImage Nothing, so the src stays unchanged and
                        ' no id number is used.
                        If System.IO.File.Exists(ImgPath) Then
                            Dim imageFS As System.IO.FileStream = System.IO.File.OpenRead(ImgPath)
                            ' Put it in a LinkedResource
                            linkImage = New LinkedResource(imageFS)
                        End If
                    End If
                    If linkImage IsNot Nothing Then
                        ' Ids are "i" plus the counter padded to eight digits, e.g. the third
                        ' embedded image gets i00000003.
                        linkImage.ContentId = String.Format("i{0}", Right(String.Format("00000000{0}", i), 8))

                        ' Modify the Body to link src to the ContentId
                        .Body = .Body.Replace(filepath, String.Format("cid:{0}", linkImage.ContentId))

                        ' Add it to our collection which we'll link to the Body
                        ResourcesList.Add(linkImage)
                        i = i + 1
                    End If
                End If
            Next

            Dim v As System.Net.Mail.AlternateView
            ' Built after all replacements so the view carries the cid references. The linked
            ' resources are attached to this view.
            v = System.Net.Mail.AlternateView.CreateAlternateViewFromString(.Body, Nothing, "text/html")
            For i = 0 To ResourcesList.Count - 1 Step 1
                v.LinkedResources.Add(CType(ResourcesList(i), LinkedResource))
            Next
            .AlternateViews.Add(v)

            For Each strCC As String In Cc.Split(";")
                If strCC.IndexOf("@") > 0 Then .CC.Add(strCC.Trim)
            Next
            For Each strBcc As String In Bcc.Split(";")
                If strBcc.IndexOf("@") > 0 Then .Bcc.Add(strBcc.Trim)
            Next
            If MailAttachment IsNot Nothing Then
                For Each o As Object In MailAttachment
                    .Attachments.Add(CType(o, System.Net.Mail.Attachment))
                Next
            End If
        End With
        Try
            SmtpMail.Send(mailObj)
        Finally
            ' The image streams are read during Send, so they are closed only afterwards, also
            ' when Send fails.
            For i = 0 To ResourcesList.Count - 1 Step 1
                Dim LinkedImage As LinkedResource = CType(ResourcesList(i), LinkedResource)
                LinkedImage.ContentStream.Close()
            Next
            mailObj.Attachments.Dispose()
        End Try
    End Sub
#End Region

End Class
