' Adds a subcategory to the major category given by LarSeq and LarCode, numbering it one past that
' major's highest MidSeq, then returns to the category list. Otherwise the page shows the major's
' existing subcategories.
Option Strict Off
Option Explicit On 

Public Class admin_prod3_add
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在這裡放置使用者程式碼以初始化網頁
        InitBaseForm("admin_prod3_add")

        If GetParam("send") <> "" And GetParam("LarCode") <> "" And GetParam("LarSeq") <> "" Then
            If IsNumeric(GetParam("LarSeq")) Then
                Dim arr As New ArrayList
                arr.Add(New Object() {"@LarSeq", GetParam("LarSeq")})
                arr.Add(New Object() {"@LarCode", GetParam("LarCode")})


                Dim MidSeq
                ' The next sequence is counted within this major only; for example, existing
                ' MidSeq values 1, 2 and 5 give 6.
                MidSeq = DLookUp("ProdClass", "Max(MidSeq)+1", "LarSeq=" & ToSQL(GetParam("LarSeq"), "Number") & " and LarCode=" & ToSQL(GetParam("LarCode"), "Text"))

                arr.Add(New Object() {"@MidSeq", MidSeq})
                ' The subcategory name is read from the MinCode field.
                arr.Add(New Object() {"@MidCode", GetParam("MinCode")})
                ExecuteNonQuery("Insert into ProdClass(LarSeq,LarCode,MidSeq,MidCode) values(@LarSeq,@LarCode,@MidSeq,@MidCode)", arr)

                Response.Redirect("admin_prod.aspx")
            End If
        End If
        ' This is reached on a plain visit or when LarSeq is not numeric, so the form is redrawn
        ' with the major's current subcategories listed.
        SetVar("AdminLarCode", GetParam("LarCode"))

        Dim dr As OleDb.OleDbDataReader
        dr = ExecuteReader("Select MIDCode,MIDSeq from ProdClass Where LarSeq=" & ToSQL(GetParam("LarSeq"), "Number") & " and LarCode=" & ToSQL(GetParam("LarCode"), "Text"))

        While dr.Read()
            SetVar("AdminMidSeq", GetValue(dr, "MidSeq"))
            SetVar("AdminMidCode", GetValue(dr, "MidCode"))

            Parse("DListShowMidClass", True)
        End While
        dr.Close()
        dr = Nothing
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("product")
    End Sub

End Class
