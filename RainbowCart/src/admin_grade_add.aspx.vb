Imports System.Data.OleDb

Public Class admin_grade_add
    Inherits RainbowCartAdminBaseForm

    ''' <summary>
    ''' Only a posted btnAdd inserts a Kou row, after which the browser is sent back to
    ''' admin_grade.aspx; a plain request just renders the form. The parameters bind positionally in
    ''' column order.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此放置使用者程式碼以初始化網頁
        InitBaseForm("admin_grade_add")
        If GetParam("btnAdd") <> "" Then
            Dim param As New ArrayList
            param.Add(New Object() {"@UserType", GetParam("UserType")})
            param.Add(New Object() {"@UserKou", GetParam("UserKou")})
            ExecuteNonQuery("Insert into Kou(UserType,UserKou) values(@UserType,@UserKou)", param)
            Response.Redirect("admin_grade.aspx")
        End If
    End Sub
    Protected Overrides Sub CheckSecurity()
        CheckFlag("config")
    End Sub
End Class
