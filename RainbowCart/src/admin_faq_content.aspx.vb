''' <summary>
''' Adds or edits one FAQ entry. Without send, an existing entry named by faqid is loaded into the
''' form. With send, UpdatePage inserts when faqid is empty and updates otherwise, then redirects to
''' the FAQ list, so ShowPage never runs after a save.
''' </summary>
Public Class admin_faq_content : Inherits RainbowCartAdminBaseForm


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("admin_faq_content")
        Dim faqid = GetParam("faqid")
        If GetParam("send") <> "" Then
            UpdatePage(faqid)
        Else
            If faqid <> "" Then
                ShowPage(faqid)
            End If
        End If

    End Sub

    Sub UpdatePage(ByVal faqid)
        Dim params As New ArrayList
        params.Add(New Object() {"@Query", Trim(Request.Form("FaqQuery"))})
        params.Add(New Object() {"@Answer", Trim(Request.Form("FaqAnswer"))})
        params.Add(New Object() {"@Class", Trim(Request.Form("FaqClass"))})
        Dim strSQL As String = ""
        ' An empty faqid means a new entry. The @id parameter is added only for the update, after
        ' the three shared ones, which matches its place at the end of the statement.
        If faqid = "" Then
            strSQL = "Insert into faq(Query,Answer,Class) values(@Query,@Answer,@Class)"
        Else
            strSQL = "Update faq set Query=@Query,Answer=@Answer,Class=@Class Where id=@id"
            params.Add(New Object() {"@id", ToSQL(faqid, "Number")})
        End If

        ExecuteNonQuery(strSQL, params)
        Response.Redirect("admin_faq.aspx")
    End Sub
    Sub ShowPage(ByVal faqid)
        Dim dr As System.Data.OleDb.OleDbDataReader = ExecuteReader("select * from faq where id=" & ToSQL(faqid, "Number"))
        ' When no row matches, DListFAQ is not parsed and the form stays unfilled.
        If dr.Read Then
            SetVar("FaqClass", GetValue(dr, "Class"))
            SetVar("FaqQuery", GetValue(dr, "Query"))
            SetVar("FaqAnswer", GetValue(dr, "Answer"))
            Parse("DListFAQ", False)
        End If
        dr.Close()
        dr = Nothing
    End Sub

    ''' <summary>
    ''' Gates the page on the "config" flag through CheckFlag, like the FAQ list.
    ''' </summary>
    Protected Overrides Sub CheckSecurity()
        CheckFlag("config")
    End Sub


End Class
