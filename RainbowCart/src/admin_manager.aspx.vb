Imports System
Imports System.Web
Imports System.Web.mail
Imports System.Web.UI.WebControls
Imports System.Data.OleDb

Public Class admin_manager
    Inherits RainbowCartAdminBaseForm

    ''' <summary>
    ''' Add takes precedence over Delete when both are posted. The list is rebuilt afterwards either
    ''' way.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此放置使用者程式碼以初始化網頁
        InitBaseForm("admin_manager")
        If GetParam("btnAdd") <> "" Then
            Add()
        ElseIf GetParam("btnDelete") <> "" Then
            Delete()
        End If
        ReBindDataGrid()
    End Sub

    ''' <summary>
    ''' The username is read from Request.Form rather than GetParam and quoted through ToSQL as
    ''' Text.
    ''' </summary>
    Sub Delete()
        ExecuteNonQuery("delete from Admin Where username=" & ToSQL(Request.Form("username"), "Text"))
    End Sub

    ''' <summary>
    ''' Checks for an existing account with the same username first. If one is found, it alerts and
    ''' returns without inserting.
    ''' </summary>
    Sub Add()
        Dim draAdmin As OleDbDataReader = ExecuteReader("Select top 1 * from Admin Where username=" & ToSQL(GetParam("username"), "Text"))

        If draAdmin.HasRows() Then
            Response.Write("<script>alert('新增失敗!! 這個帳號已經存在!!');</script>")
            draAdmin.Close()
            draAdmin = Nothing
            Exit Sub
        End If
        draAdmin.Close()
        draAdmin = Nothing

        Dim param As New ArrayList
        param.Add(New Object() {"@username", GetParam("username")})
        param.Add(New Object() {"@password", GetParam("password")})

        ' The column names are bracketed. The parameters bind positionally: username first, then
        ' password.
        ExecuteNonQuery("Insert into Admin([username],[password]) " _
            & "values(@username,@password) ", param)

    End Sub

    ''' <summary>
    ''' Lists every admin. On the row matching Session("Admin"), CurrentUser is shown and
    ''' NotCurrentUser hidden; every other row gets the reverse, so the template can offer different
    ''' controls for the signed-in account.
    ''' </summary>
    Sub ReBindDataGrid()
        Dim username
        Dim draAdmin As OleDbDataReader = ExecuteReader("Select * from Admin ")
        While draAdmin.Read()
            username = GetValue(draAdmin, "username")
            If username = Session("Admin") Then
                SetVar("CurrentUser", "")
                SetVar("NotCurrentUser", "style=""display:none""")
            Else
                SetVar("CurrentUser", "style=""display:none""")
                SetVar("NotCurrentUser", "")
            End If
            SetVar("username", username)
            SetVar("password", GetValue(draAdmin, "password"))
            Parse("DListManager", True)
        End While
        draAdmin.Close()
        draAdmin = Nothing
    End Sub

    ''' <summary>
    ''' Uses the "manager" flag, as do the detail and power pages.
    ''' </summary>
    Protected Overrides Sub CheckSecurity()
        CheckFlag("manager")
    End Sub

End Class
