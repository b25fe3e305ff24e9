' Shows the two-level product category tree kept in ProdClass and deletes categories on request.
' Page_Load runs Main_Delete first, so the listing already reflects a deletion. It then queries
' the subcategories of each distinct major category and builds one nested block per major.
Option Strict Off
Option Explicit On 

Public Class admin_prod
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("admin_prod")
        Main_Delete()
        Dim dr As OleDb.OleDbDataReader

        dr = ExecuteReader("select Distinct LarCode,LarSeq from ProdClass order by LarSeq")

        If Not dr.HasRows Then
            '查詢資料錶中是否有記錄
            dr.Close()
            dr = Nothing
            SetVar("DListShowDetail", "")
            Parse("ShowDetailNoRecords", False)
            Parse("FormShowDetail", False)
            Exit Sub
        End If
        Dim totalcount
        While dr.Read()
            Dim LarCode
            LarCode = GetValue(dr, "LarCode")
            SetVar("ShowDetailLarSeq", GetValue(dr, "LarSeq"))
            SetVar("ShowDetailLarcode", LarCode)
            SetVar("ShowDetailLarcodeUrlEncode", Server.UrlEncode(LarCode))
            Dim drd As OleDb.OleDbDataReader
            Dim sql2
            ' This is one extra query per major category, ordered by MIDSeq so that subcategories
            ' appear in their set order.
            sql2 = "select ClassId,MIDCode,MIDSeq from ProdClass where larcode=" & ToSQL(LarCode, "Text") & " order by MIDSeq"
            drd = ExecuteReader(sql2)
            While drd.Read
                SetVar("ShowDetailClassId", drd("ClassId"))
                SetVar("ShowDetailMIDSeq", drd("MIDSeq"))
                SetVar("ShowDetailMIDCode", drd("MIDCode"))
                Parse("DListShowDetail", True)
            End While

            drd.Close()
            drd = Nothing

            Parse("DListShowBigDetail", True)
            ' Clearing the inner list after each major keeps one group's subcategory rows from
            ' carrying into the next group.
            SetVar("DListShowDetail", "")

            totalcount = totalcount + 1
        End While
        dr.Close()
        dr = Nothing

        SetVar("ShowDetailNoRecords", "")
        Parse("FormShowDetail", False)
    End Sub

    Sub Main_Delete()

        Dim sql

        ' DelLar wins when both are sent, and it removes every row with that LarSeq, which is the
        ' whole major category with all its subcategories. DelMid removes a single row by ClassId.
        If GetParam("DelLar") <> "" Then
            sql = "delete from ProdClass Where LarSeq=" & ToSQL(GetParam("DelLar"), "Number")
            ExecuteNonQuery(sql)
        ElseIf GetParam("DelMid") <> "" Then
            sql = "delete from ProdClass Where ClassId=" & ToSQL(GetParam("DelMid"), "Number")
            ExecuteNonQuery(sql)
        End If
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("product")
    End Sub
End Class
