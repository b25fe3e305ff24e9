Imports System
Imports System.Web
Imports System.Web.mail
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.text.regularexpressions

Public Class admin_manager_power
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此放置使用者程式碼以初始化網頁
        InitBaseForm("admin_manager_power")
        ' Update runs first so the reload below shows the saved flags. The account is then
        ' identified by the posted username, not the query string.
        If GetParam("btnUpdatePower") <> "" Then
            Update()
        End If
        Dim draAdmin As OleDbDataReader = ExecuteReader("Select top 1 * from Admin Where username=" & ToSQL(Request.Form("username"), "Text"))

        If draAdmin.Read() Then
            SetVar("username", GetValue(draAdmin, "username"))
            ' The account with id 1 always shows as checked, and its onclick keeps the box
            ' checked; its flag column is not read.
            If GetValue(draAdmin, "id") = 1 Then
                SetVar("checked", " checked onclick=""this.checked=true;"" ")
            Else
                ' Spaces are removed and the flag list is split on commas. Each name becomes a
                ' template variable set to checked, so "message, config" checks message and
                ' config.
                Dim arr As Object = Split(Replace(CStr(GetValue(draAdmin, "flag")), " ", ""), ",")
                Dim i As Integer
                For i = 0 To UBound(arr)
                    SetVar(arr(i), " checked ")
                Next
            End If
        End If
        draAdmin.Close()
        draAdmin = Nothing
    End Sub

    Sub Update()
        ' Replaces the whole flag string with the posted "flag" value. Several checked boxes
        ' sharing that name arrive comma-joined in Request.Form, which matches the split used when
        ' loading.
        ExecuteNonQuery("Update Admin set flag=" & ToSQL(request.Form("flag"), "Text") & " Where username=" & ToSQL(Request.Form("username"), "Text"))
        Response.Write("<script>alert('修改成功!!');</script>")
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("manager")
    End Sub

End Class
