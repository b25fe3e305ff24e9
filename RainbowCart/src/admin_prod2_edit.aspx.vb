' Renames or renumbers a major category. The old LarSeq and LarCode come back from the form and
' select every row of that major, and all of those rows get the new iLarSeq and iLarCode. A plain
' visit puts the old values into the form.
Option Strict Off
Option Explicit On 

Public Class admin_prod2_edit
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在這裡放置使用者程式碼以初始化網頁
        InitBaseForm("admin_prod2_edit")

        If GetParam("send") <> "" Then
            ' OleDb binds parameters by position, so they are added in the order their
            ' placeholders appear in the statement.
            Dim arr As New ArrayList
            arr.Add(New Object() {"@iLarSeq", GetParam("iLarSeq")})
            arr.Add(New Object() {"@iLarCode", GetParam("iLarCode")})
            arr.Add(New Object() {"@LarSeq", GetParam("LarSeq")})
            arr.Add(New Object() {"@LarCode", GetParam("LarCode")})
            ExecuteNonQuery("Update ProdClass set LarSeq=@iLarSeq,LarCode=@iLarCode Where LarSeq=@LarSeq and LarCode=@LarCode", arr)

            Response.Redirect("admin_prod.aspx")
        End If

        SetVar("AdminLarSeq", GetParam("LarSeq"))
        SetVar("AdminLarCode", GetParam("LarCode"))
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("product")
    End Sub
End Class
