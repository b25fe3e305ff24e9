' Edits one subcategory chosen by ClassId. A post updates its sequence and name and returns to the
' category list, while a plain visit loads the current MidSeq and MidCode into the form.
Option Strict Off
Option Explicit On 

Public Class admin_prod3_edit
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在這裡放置使用者程式碼以初始化網頁
        InitBaseForm("admin_prod3_edit")
        If GetParam("send") <> "" Then
            Dim sql As String
            sql = "Update ProdClass set MidSeq=" & ToSQL(GetParam("iMidSeq"), "Number") & ",MidCode=" & ToSQL(GetParam("iMidCode"), "Text") & " Where ClassId=" & ToSQL(GetParam("ClassId"), "Number")

            ExecuteNonQuery(sql)
            Response.Redirect("admin_prod.aspx")
        End If
        Dim dr As OleDb.OleDbDataReader
        dr = ExecuteReader("Select MIDCode,MIDSeq from ProdClass Where ClassId=" & ToSQL(GetParam("ClassId"), "Number"))

        ' ClassId picks out a single row, so at most one is read; if none matches, the form fields
        ' stay unset.
        If dr.Read Then
            SetVar("AdminMidSeq", GetValue(dr, "MidSeq"))
            SetVar("AdminMidCode", GetValue(dr, "MidCode"))
        End If
        dr.Close()
        dr = Nothing
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("product")
    End Sub
End Class
