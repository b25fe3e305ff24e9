''' <summary>
''' Adds or edits a single news item. On btnAdd it inserts a new row, and on btnUpdate it updates
''' the row given by NewsID. In both cases it then redirects to the news list, which ends this
''' request. Otherwise, a NewsID parameter loads that row's fields into the template and sets
''' AddMode, while a missing NewsID sets EditMode instead. CheckSecurity requires the news flag, as
''' the list page does.
''' </summary>
Public Class admin_news_add
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此處放置初始化頁的使用者程式碼
        Me.InitBaseForm("admin_news_add")

        If Me.GetParam("btnAdd") <> "" Then
            Dim params As System.Collections.ArrayList
            params = New System.Collections.ArrayList
            ' Name/value pairs are added in the same order as their placeholders appear in the
            ' SQL. Publisher comes from Session("Admin") rather than from the form.
            params.Add(New Object() {"@NewsTitle", Me.GetParam("NewsTitle")})
            params.Add(New Object() {"@NewsContain", Me.GetParam("NewsContain")})
            params.Add(New Object() {"@PubDate", Me.GetParam("PubDate")})
            params.Add(New Object() {"@OffDate", Me.GetParam("OffDate")})
            params.Add(New Object() {"@Publisher", Session("Admin")})
            Me.ExecuteNonQuery("Insert into news(NewsTitle,NewsContain,PubDate,OffDate,Publisher,Online) values(@NewsTitle,@NewsContain,@PubDate,@OffDate,@Publisher,true)", params)
            Response.Redirect("admin_news.aspx")
        ElseIf Me.GetParam("btnUpdate") <> "" Then
            Dim params As System.Collections.ArrayList
            params = New System.Collections.ArrayList
            params.Add(New Object() {"@NewsTitle", Me.GetParam("NewsTitle")})
            params.Add(New Object() {"@NewsContain", Me.GetParam("NewsContain")})
            params.Add(New Object() {"@PubDate", Me.GetParam("PubDate")})
            params.Add(New Object() {"@OffDate", Me.GetParam("OffDate")})
            params.Add(New Object() {"@Publisher", Session("Admin")})
            params.Add(New Object() {"@NewsID", Me.GetParam("NewsID")})
            ' Saving an edit also sets Online to true, so an item that was taken offline is
            ' published again.
            Me.ExecuteNonQuery("Update news Set NewsTitle=@NewsTitle,NewsContain=@NewsContain,PubDate=@PubDate,OffDate=@OffDate,Publisher=@Publisher,Online=true where NewsID=@NewsID", params)
            Response.Redirect("admin_news.aspx")
        End If


        If Me.GetParam("NewsID") <> "" Then
            Dim RecordSet As System.Data.OleDb.OleDbDataReader
            RecordSet = Me.ExecuteReader("select top 1 * from news Where NewsID=" & Me.ToSQL(Me.GetParam("NewsID"), "Number"))
            ' If no row matches the NewsID, no fields and neither mode variable are set, but the
            ' reader is still closed.
            If RecordSet.Read() Then
                Me.SetVar("NewsTitle", Me.GetValue(RecordSet, "NewsTitle"))
                Me.SetVar("NewsContain", Me.GetValue(RecordSet, "NewsContain"))
                Me.SetVar("PubDate", Me.GetValue(RecordSet, "PubDate"))
                Me.SetVar("OffDate", Me.GetValue(RecordSet, "OffDate"))
                Me.SetVar("AddMode", "")
            End If
            RecordSet.Close()
            RecordSet = Nothing
        Else
            Me.SetVar("EditMode", "")
        End If
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("news")
    End Sub
End Class
