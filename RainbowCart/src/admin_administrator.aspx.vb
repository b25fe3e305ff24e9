''' <summary>
''' Lets the signed-in administrator change their own username and password. Update finds the row by
''' the name kept in Session("Admin"), refuses a new name that another row already uses, writes both
''' fields and then moves the session to the new name. ReBindDataGrid runs after it and reads the
''' row through that session name, so the form shows the saved values. Access needs the
''' administrator flag.
''' </summary>
Public Class admin_administrator
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("admin_administrator")

        If GetParam("btnUpdate") <> "" Then
            Update()
        End If

        ReBindDataGrid()
    End Sub

    Sub Update()

        ' The duplicate check runs only when the name changes, because keeping the same name would
        ' always find its own row.
        If Session("Admin") <> GetParam("username") Then
            Dim drData As OleDb.OleDbDataReader
            drData = ExecuteReader("Select top 1 * from Admin Where username=" & ToSQL(GetParam("username"), "Text"))
            If drData.HasRows Then
                ' The alert is written into the response and the method leaves before any update,
                ' so the form shows the stored values again.
                Response.Write("<script>alert('修改失敗!! 這個帳號已經存在!!');</script>")
                drData.Close()
                drData = Nothing
                Exit Sub
            End If
            drData.Close()
            drData = Nothing
        End If

        Dim params As New ArrayList
        params.Add(New Object() {"@username", GetParam("username")})
        params.Add(New Object() {"@password", GetParam("password")})
        params.Add(New Object() {"@Admin", Session("Admin")})
        ExecuteNonQuery("Update Admin Set [username]=@username,[password]=@password Where username=@Admin", params)
        ' This must follow the update: the Where clause above still needs the old name, and
        ' ReBindDataGrid needs the new one.
        If Session("Admin") <> GetParam("username") Then
            Session("Admin") = GetParam("username")
        End If

    End Sub

    Sub ReBindDataGrid()
        Dim drData As OleDb.OleDbDataReader
        drData = ExecuteReader("Select top 1 * from Admin Where username=" & ToSQL(CStr(Session("Admin")), "Text"))
        If drData.Read() Then
            SetVar("username", GetValue(drData, "username"))
            SetVar("password", GetValue(drData, "password"))
        End If
        drData.Close()
        drData = Nothing
    End Sub

    '檢查權限
    Protected Overrides Sub CheckSecurity()
        CheckFlag("administrator")
    End Sub

End Class
