''' <summary>
''' When an email parameter is posted, the password reminder is handled by GetForgotPassword;
''' otherwise ShowSendMessage is set empty.
''' </summary>
Public Class forgot
    Inherits RainbowCartBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("forgot")

        Dim email As Object = GetParam("email")
        If email <> "" Then
            GetForgotPassword(email)
        Else
            SetVar("ShowSendMessage", "")
        End If
    End Sub

End Class
