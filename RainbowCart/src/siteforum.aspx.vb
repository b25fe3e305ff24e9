''' <summary>
''' Shows the guestbook, listing Feedback rows with online='1' and Del false, eight per page with
''' the newest first, and accepts new posts. When a post has send=ok, the typed code is checked
''' against the Session verification code before Main_Add inserts the entry and redirects back here.
''' This check runs before InitBaseForm, so a successful post ends with the redirect instead of the
''' listing. Paging counts the rows, excludes the IDs of earlier pages with a NOT IN subquery under
''' the same filter and order, and shows the top eight left. Each row's reply block is filled only
''' when that row has reply text.
''' </summary>
Public Class siteforum
    Inherits RainbowCartBaseForm
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Request("send") = "ok" Then
            ' A missing code, from an expired Session or one already used, is empty and fails the
            ' first test.
            Dim code As String = CStr(Session("verifycode"))
            Session.Remove("verifycode") ' a code is good for one try
            ' The typed value is uppercased before the comparison, so lowercase input matches a
            ' code stored in capitals.
            If code = "" OrElse UCase(Request.Form("verifycode")) <> code Then
                ' After a failed check the page still goes on to render the listing below.
                messagebox("驗證碼錯誤!!")
            Else
                Main_Add()
            End If
        End If

        InitBaseForm("siteforum")
        Dim sSQLCmd, rsData As System.Data.OleDb.OleDbDataReader
        Dim dLastModify, bBrowse, bNoRecords, Index, Total
        Dim CurrentPage As String, DropdownCurrentPage As String, lShowPostsPerPage As Object, lCurrentPage As Integer
        Dim lCount As Integer, lPageCount As Integer
        Dim fldID
        Dim filed_rownum, requery_or_requeryrownum, filed_rownum_others
        Dim strSQL, filter_sortColumsSQL, filter_condition


        requery_or_requeryrownum = ""
        filter_sortColumsSQL = " order by Postdate desc"
        
		filter_condition = ""
		
		dLastModify = ""
        strSQL = ""
        bNoRecords = False
        lShowPostsPerPage = 8
        Index = 0

        ' Example: 17 visible posts give 17/8 = 2.125, which CLng makes 2. Since 16 < 17, the next
        ' line raises it to 3 pages.
        lCount = DLookUp("Feedback", "count(1)", "online='1' and Del=false ")
        lPageCount = CLng(lCount / lShowPostsPerPage)
        If lPageCount * lShowPostsPerPage < lCount Then lPageCount = lPageCount + 1
        ' A missing iPage becomes "0" and then page 1, while a numeric value passes through
        ' unchanged.
        lCurrentPage = CInt(String.Format("0{0}", GetParam("iPage")))
        If lCurrentPage = 0 Then lCurrentPage = 1
        If lCurrentPage > 1 Then
            ' Page 2 excludes the top 8 IDs in Postdate order, so the query below returns posts 9
            ' to 16.
            filter_condition = filter_condition & " And ID not in (Select top " & (lShowPostsPerPage) * (lCurrentPage - 1) & " ID From Feedback Where online='1' and Del=false " & filter_condition & filter_sortColumsSQL & ")"
        End If
        strSQL = "select top " & lShowPostsPerPage & " * from Feedback Where online='1' and Del=false "
        strSQL = strSQL & filter_condition & filter_sortColumsSQL
        rsData = ExecuteReader(strSQL)

        SetVar("iTotalCount", lCount)
        SetVar("iPageCount", lPageCount)
        If Not rsData.HasRows Then
            rsData.Close()
            rsData = Nothing
            SetVar("DListSiteforum", "")
            Parse("SiteforumNoRecords", False)
            Parse("FormSiteforum", False)
            Exit Sub
        End If
		' Index stops the loop after eight rows even if more are returned.
		Do While rsData.Read() And Index < lShowPostsPerPage
            Dim SiteforumId, SiteforumUserId, SiteforumUserName, SiteforumUserMail, SiteforumComments, SiteforumPostdate, SiteforumReplay, SiteforumReplayDate, SiteforumReplayer, SiteforumOnline, SiteforumIP
            SiteforumId = GetValue(rsData, "ID")
            SiteforumUserId = GetValue(rsData, "UserId")
            SiteforumUserName = GetValue(rsData, "UserName")
            SiteforumUserMail = GetValue(rsData, "UserMail")
            SiteforumComments = GetValue(rsData, "Comments")
            SiteforumPostdate = GetValue(rsData, "Postdate")
            SiteforumReplay = GetValue(rsData, "Replay")
            SiteforumReplayDate = GetValue(rsData, "ReplayDate")
            SiteforumReplayer = GetValue(rsData, "Replayer")
			SiteforumOnline = GetValue(rsData, "Online")
            SiteforumIP = GetValue(rsData, "IP")

            SetVar("SiteforumId", SiteforumId)
            SetVar("SiteforumUserId", SiteforumUserId)
            SetVar("SiteforumUserName", SiteforumUserName)
			SetVar("SiteforumUserMail", SiteforumUserMail)
            SetVar("SiteforumComments", SiteforumComments)
            SetVar("SiteforumPostdate", SiteforumPostdate)
            SetVar("SiteforumPostdate", SiteforumPostdate)
            SetVar("SiteforumReplay", SiteforumReplay)
            SetVar("SiteforumReplayDate", SiteforumReplayDate)
            SetVar("SiteforumReplayer", SiteforumReplayer)
            SetVar("SiteforumOnline", SiteforumOnline)
            SetVar("SiteforumIP", SiteforumIP)
            ' When Replay is empty the reply block is blanked. Otherwise it is parsed with this
            ' row's reply values.
            If SiteforumReplay = "" Then
                SetVar("SiteforumNoReplayRecords", "")
            Else
                Parse("SiteforumNoReplayRecords", False)
            End If
            Parse("DListSiteforum")
            Index = Index + 1
        Loop
        rsData.Close()
        rsData = Nothing

        '分頁
        SetVar("PrevPage", lCurrentPage - 1)
        ' PrevPage can be 0 and NextPage can exceed lPageCount. The "_" markers below flag the
        ' first and last page for the template.
        SetVar("NextPage", lCurrentPage + 1)

        If lCurrentPage = 1 Then
            SetVar("NavigatorFirstPage", "_")
        End If

        If lCurrentPage = lPageCount Then
            SetVar("NavigatorLastPage", "_")
        End If

        CurrentPage = ""
        DropdownCurrentPage = ""
        ' Builds the inline page links and dropdown options, with the current page shown unlinked
        ' and selected.
        For iP As Integer = 1 To lPageCount
            If iP = lCurrentPage Then
                CurrentPage = CurrentPage & iP & "&nbsp;&nbsp;  "
                DropdownCurrentPage = DropdownCurrentPage & "<option value='" & iP & "' selected>" & iP
            Else
                CurrentPage = CurrentPage & "<a href=""?iPage=" & iP & """>" & iP & "</a>　"
                DropdownCurrentPage = DropdownCurrentPage & "<option value='" & iP & "'>" & iP
            End If
        Next
        SetVar("CurrentPage", CurrentPage)
        SetVar("DropdownCurrentPage", DropdownCurrentPage)


        SetVar("ShowSiteforumNoRecords", "")
        Parse("FormSiteforum", False)
    End Sub
    ''' <summary>
    ''' Inserts a post only when name and comments are both non-empty. Otherwise it returns silently
    ''' and the page simply lists the posts. The online value comes from the form and the IP from
    ''' REMOTE_ADDR, all passed as named parameters to ExecuteNonQuery.
    ''' </summary>
    Sub Main_Add()

        If Request("name") = "" Or Request("comments") = "" Then
        Else
            Dim strSQL As String, sFields As String, sValues As String, arrParams As ArrayList
            strSQL = "Insert into Feedback(username,comments,usermail,online,IP) values(@username,@comments,@usermail,@online,@IP)"
            arrParams = New ArrayList()
            arrParams.Add(New Object() {"@username", Request("name")})
            arrParams.Add(New Object() {"@comments", Request("comments")})
            arrParams.Add(New Object() {"@usermail", Request("email")})
            arrParams.Add(New Object() {"@online", Request("online")})
            arrParams.Add(New Object() {"@IP", Request.ServerVariables("REMOTE_ADDR")})
            ExecuteNonQuery(strSQL, arrParams)
            ' Redirecting after the insert means a browser refresh reloads the list instead of
            ' resubmitting the post.
            Response.Redirect("siteforum.aspx")
        End If
    End Sub
End Class
