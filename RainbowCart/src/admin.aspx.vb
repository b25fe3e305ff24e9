''' <summary>
''' Loads the "admin" template, builds a licence-warning table that includes the SerialNo config
''' value, and writes the template back. The warning is inserted just before "&lt;/body&gt;" when
''' that tag is found after position zero. Otherwise it is appended to the end. The same serial
''' number appears in every rendering, so changing the config value changes the warning.
''' </summary>
Public Class admin
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("admin")

        '加入關於版權授權的警告

        Dim objRainbowCartCore As New RainbowCartCore()
        Dim strSerialNo As String
        Dim strMessage As String
        Dim strContent As String

        strSerialNo = objRainbowCartCore.getConfig("SerialNo")

        strMessage = "<table width=700 align=center><tr><td class=""d2"" style=""color:black"">本軟體為單一 IP 授權，並禁止任何形式之轉借、轉租、轉售等提供他人使用之行為。若您需可轉租之多站台授權，請另行購買虛擬主機授權。"
        strMessage &= "授權序號：" & strSerialNo & "<BR>若需更換 IP，請利用此序號重新註冊即可，原註冊 IP 立即失效，若您未購買本軟體，請立即停止使用，以免構成侵權行為。"
        strMessage &= "</td></tr></table>"

        strContent = GetVar("admin")

        If strContent.IndexOf("</body>") > 0 Then
            strContent = strContent.Replace("</body>", strMessage & "</body>")
        Else
            strContent &= strMessage
        End If

        UpdateTemplate("admin", strContent)

    End Sub

    '檢查權限
    Protected Overrides Sub CheckSecurity()
    End Sub

End Class
