Imports System
Imports System.Web
Imports System.Web.mail
Imports System.Web.UI.WebControls
Imports System.Data.OleDb

Public Class admin_manager_detail
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此放置使用者程式碼以初始化網頁
        InitBaseForm("admin_manager_detail")
        If GetParam("btnUpdate") <> "" Then
            Update()
        End If
        ReBindDataGrid()

    End Sub

    ''' <summary>
    ''' The query-string username identifies the account being edited, and the form username is its
    ''' new name. The duplicate check only runs when the name changes; renaming onto an existing
    ''' name alerts and stops.
    ''' </summary>
    Sub Update()
        If Not (Request.Form("username") = Request.QueryString("username")) Then
            Dim draAdmin2 As OleDbDataReader = ExecuteReader("Select top 1 * from Admin Where username=" & ToSQL(Request.Form("username"), "Text"))
            If draAdmin2.HasRows() Then
                Response.Write("<script>alert('修改失敗!! 這個帳號已經存在!!');</script>")
                draAdmin2.Close()
                draAdmin2 = Nothing
                Exit Sub
            End If
            draAdmin2.Close()
            draAdmin2 = Nothing
        End If

        Dim param As New ArrayList
        param.Add(New Object() {"@username", Request.Form("username")})
        param.Add(New Object() {"@password", GetParam("password")})
        param.Add(New Object() {"@username1", Request.QueryString("username")})
        ' Positional order is new name, password, then old name, matching the placeholders.
        ExecuteNonQuery("Update Admin Set [username]=@username,[password]=@password Where [username]=@username1", param)
        ' If the edited account is the signed-in one (compared case-insensitively), the session
        ' name follows the rename. This keeps admin_manager's current-user match working.
        If LCase(Session("Admin")) = LCase(Request.QueryString("username")) Then
            Session("Admin") = Request.Form("username")
        End If
        Response.Redirect("admin_manager.aspx")
    End Sub

    ''' <summary>
    ''' Loads the account named in the query string. If it does not exist, the username and password
    ''' variables stay unset.
    ''' </summary>
    Sub ReBindDataGrid()
        Dim draAdmin As OleDbDataReader = ExecuteReader("Select top 1 * from Admin Where username=" & ToSQL(Request.QueryString("username"), "Text"))
        If draAdmin.Read Then
            SetVar("username", GetValue(draAdmin, "username"))
            SetVar("password", GetValue(draAdmin, "password"))
        End If
        draAdmin.Close()
        draAdmin = Nothing
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("manager")
    End Sub

End Class
