Imports System.Data.OleDb

Public Class FAQ
    Inherits RainbowCartBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim rs As OleDbDataReader

        InitBaseForm("FAQ")
        ' Lists each distinct category among online FAQ entries. With none, the empty list and the
        ' no-records block are rendered and the page stops here.
        rs = ExecuteReader("select distinct Class from faq where online=true order by Class asc ")
        If rs.HasRows = False Then
            rs.Close()
            rs = Nothing
            SetVar("DListShowFAQ", "")
            Parse("ShowFAQNoRecords", False)
            Parse("FormShowFAQ", False)
            Exit Sub
        End If

        Dim iCounter As Integer = 100
        While rs.Read = True

            Dim rowclass As Object = GetValue(rs, "Class")
            SetVar("ShowFAQClass", rowclass)
            ' Numbering restarts at 1 in each category, and entries follow addtime order.
            Dim iCounter2 As Integer = 1
            Dim rs2 As OleDbDataReader
            ' This second reader is opened while the category reader is still open, once per
            ' category.
            rs2 = ExecuteReader("select * from faq where online=true and Class=" & ToSQL(rowclass, "Text") & " order by addtime asc ")
            While rs2.Read = True
                SetVar("ShowFAQiCounter", iCounter2)
                SetVar("ShowFAQQuery", GetValue(rs2, "Query"))
                SetVar("ShowFAQAnswer", GetValue(rs2, "Answer"))
                ' Each entry is appended to DListShowFAQ.
                Parse("DListShowFAQ")
                iCounter2 = iCounter2 + 1
            End While
            rs2.Close()
            rs2 = Nothing

            Parse("DListShowBigFAQ")
            ' After the category block takes the accumulated entries, the list is cleared so the
            ' next category starts empty.
            SetVar("DListShowFAQ", "")

        End While
        rs.Close()
        rs = Nothing

        SetVar("ShowFAQNoRecords", "")
        Parse("FormShowFAQ", False)

    End Sub

End Class
