' Creates a new major category. A major exists only as rows of ProdClass, so it is inserted
' together with one placeholder subcategory at MidSeq 1, which makes it appear in the category
' list. A non-numeric LarSeq or a missing field just redraws the form.
Option Strict Off
Option Explicit On 

Public Class admin_prod2_add
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在這裡放置使用者程式碼以初始化網頁
        InitBaseForm("admin_prod2_add")

        If GetParam("send") <> "" And GetParam("LarCode") <> "" And GetParam("LarSeq") <> "" Then
            If IsNumeric(GetParam("LarSeq")) Then
                Dim arr As New ArrayList
                arr.Add(New Object() {"@LarSeq", GetParam("LarSeq")})
                arr.Add(New Object() {"@LarCode", GetParam("LarCode")})
                ExecuteNonQuery("Insert into ProdClass(LarSeq,LarCode,MidSeq,MidCode) values(@LarSeq,@LarCode,1,'未命名')", arr)

                Response.Redirect("admin_prod.aspx")
            End If
        End If
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("product")
    End Sub
End Class
