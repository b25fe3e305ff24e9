''' <summary>
''' Lists FAQ entries and deletes those whose ids are posted in faqid. Page_Load deletes before
''' ShowData runs, so removed entries are already gone from the list.
''' </summary>
Public Class admin_faq : Inherits RainbowCartAdminBaseForm


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("admin_faq")

        Dim faqid = Replace(Trim(Request.Form("faqid")), "'", "")
        If faqid <> "" Then
            DelData(faqid)
        End If

        ShowData()

    End Sub

    Sub DelData(ByVal faqid)
        ' Keeps only the whole-number pieces of the comma-separated ids, so "4,x, 9" deletes ids 4
        ' and 9; when no piece parses, the delete is skipped.
        Dim ids As New List(Of String)
        For Each part As String In CStr(faqid).Split(","c)
            Dim num As Long
            If Long.TryParse(Trim(part), num) Then ids.Add(num.ToString())
        Next
        If ids.Count = 0 Then Exit Sub
        Dim strSQL = "Delete from faq Where id in (" & String.Join(",", ids.ToArray()) & ")"
        ExecuteNonQuery(strSQL)
    End Sub
    Sub ShowData()
        ' Entries are grouped by Class with the oldest first within each group, and each answer
        ' goes through setlen with 60 before display.
        Dim dr As System.Data.OleDb.OleDbDataReader = ExecuteReader("select * from faq order by Class asc,addtime asc")
        While dr.Read
            SetVar("FaqId", GetValue(dr, "Id"))
            SetVar("FaqClass", GetValue(dr, "Class"))
            SetVar("FaqQuery", GetValue(dr, "Query"))
            SetVar("FaqAnswer", setlen(GetValue(dr, "Answer"), 60))
            Parse("DListFAQ", True)
        End While
        dr.Close()
        dr = Nothing
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("config")
    End Sub


End Class
