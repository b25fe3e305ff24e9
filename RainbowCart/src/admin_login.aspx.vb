Imports System.Data.OleDb

Public Class admin_login
    Inherits RainbowCartAdminBaseForm

    ''' <summary>
    ''' LoadMenu is cleared during Init, so it is already false when InitBaseForm runs in Page_Load.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        LoadMenu = False
    End Sub


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此放置使用者程式碼以初始化網頁
        InitBaseForm("admin_login")
        Dim v As [Version] = My.Application.Info.Version
        SetVar("version", [String].Format("v{0}.{1}.{2}", _
        v.Major, v.Minor, v.Build))
        If Not GetParam("btnLogin") = "" Then
			Dim code As String = CStr(Session("verifycode"))
			Session.Remove("verifycode") ' a code is good for one try
			' The posted code is uppercased but the stored one is not, so only an uppercase stored
			' code can match. A missing session code compares equal to "" and fails. Any failure
			' redirects to error 010.
			If code = "" OrElse UCase(Request.Form("verifycode")) <> code Then Response.Redirect("../error.aspx?error=010")
            ' Only the username goes into the query; the password is compared afterwards. Both an
            ' unknown user and a wrong password show the same message.
            Dim sql As String = "Select top 1 * from Admin Where username=" & ToSQL(GetParam("username"), "Text")
            Dim draAdmin As OleDbDataReader = ExecuteReader(sql)
            If draAdmin.Read Then
                If Not GetValue(draAdmin, "password") = GetParam("password") Then
                    messagebox("帳號/密碼 錯誤!!")
                Else
                    Session("Admin") = GetValue(draAdmin, "username")
                    ' flag holds the comma-separated flag list that admin_manager_power edits.
                    Session("flag") = GetValue(draAdmin, "flag")
                End If
            Else
                messagebox("帳號/密碼 錯誤!!")
            End If
            draAdmin.Close()
            draAdmin = Nothing
        End If

        ' Runs on every load, so an admin who is already signed in is sent straight to a local
        ' returnUrl, or to admin.aspx otherwise.
        If Not Session("Admin") = "" Then
            Dim returnUrl As Object = GetParam("returnUrl")
            If Not IsLocalUrl(CStr(returnUrl)) Then returnUrl = "admin.aspx"
            Response.Redirect(returnUrl)
        End If
    End Sub

    Private Function IsLocalUrl(ByVal url As String) As Boolean
        If url Is Nothing OrElse url = "" Then Return False
        If url.StartsWith("//") OrElse url.StartsWith("/\") OrElse url.StartsWith("\") Then Return False
        For Each c As System.Char In url
            If System.Char.IsControl(c) Then Return False
        Next
        Dim absolute As System.Uri = Nothing
        Return Not System.Uri.TryCreate(url, System.UriKind.Absolute, absolute)
    End Function

    ''' <summary>
    ''' Left empty: unlike the other admin pages, no CheckFlag call is made here.
    ''' </summary>
    Protected Overrides Sub CheckSecurity()
    End Sub
End Class
