''' <summary>
''' The storefront page that UserLogin and admin_login send a failed sign-in to: it shows what the
''' code in error= means.
''' </summary>
Public Class [error]
    Inherits RainbowCartBaseForm

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("error")
        Select Case GetParam("error")
            Case "003"
                SetVar("ErrorMessage", "查無此帳號，或帳號目前無法使用")
            Case "004"
                SetVar("ErrorMessage", "帳號或密碼錯誤")
            Case "005"
                SetVar("ErrorMessage", "您已經登入了")
            Case "010"
                SetVar("ErrorMessage", "驗證碼錯誤")
        End Select
    End Sub
End Class
