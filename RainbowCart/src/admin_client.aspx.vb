''' <summary>
''' Lists member accounts for administrators, ten per page, and soft-deletes the ones ticked on the
''' form. Page_Load runs the delete before ReBindDataGrid, so the list it builds already leaves out
''' the removed rows. Search clauses are built only when the search button is posted and are kept in
''' the session, so later page-link requests that carry only iPage reuse the last filter. Each page
''' skips earlier rows with a NOT IN subquery over the same filter and order, then fills one
''' template row per record and builds both a link navigator and a page dropdown.
''' </summary>
Public Class admin_client : Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("admin_client")

        If GetParam("btnDelete") <> "" Then
            memberdel()
        End If
        ReBindDataGrid()
    End Sub
    ''' <summary>
    ''' Parses the posted comma-separated usernum list and drops any piece that is not a whole
    ''' number, so "12, 7,x" becomes "12,7". Rows are marked with the deleted status rather than
    ''' removed, and the list query's base condition then hides them.
    ''' </summary>
    Sub memberdel()
        Dim usernumid = Replace(Request.Form("usernum"), "'", "")
        If usernumid = "" Then Exit Sub
        Dim ids As New List(Of String)
        For Each part As String In usernumid.Split(","c)
            Dim num As Long
            If Long.TryParse(Trim(part), num) Then ids.Add(num.ToString())
        Next
        If ids.Count = 0 Then Exit Sub
        ExecuteNonQuery("Update UserMain Set Status='刪除' where usernum in (" & String.Join(",", ids.ToArray()) & ")")
    End Sub
    Sub ReBindDataGrid()
        ' Soft-deleted members never appear, and any saved search clauses are appended after this
        ' base condition.
        Dim sSearch = " Where Status <> '刪除' "
        Dim sOrderBy = " order by SignDate desc"
        Dim strSelect = ""
        Dim strCount = ""
        Dim bDebug = False

        Dim PageSize = 10
        Dim recPos = 0

        Dim men = GetParam("men")
        Dim city = GetParam("city")
        Dim signUp = GetParam("Signup")
        Dim sFilter

        If GetParam("btnSearch") <> "" Then

            If men <> "" Then sFilter &= " and ( UserId like " & ToSQL("%" & men & "%", "Text") & " or username like " & ToSQL("%" & men & "%", "Text") & ")"
            If city <> "" Then sFilter &= " and ( city like " & ToSQL("%" & city & "%", "Text") & " or address like " & ToSQL("%" & city & "%", "Text") & ")"
            If signUp <> "" Then sFilter &= " and signdate like " & ToSQL("%" & signUp & "%", "Text")

            ' The filter is stored even when it is empty, so a search with every box blank clears
            ' an earlier filter.
            Session("admin_client_sSearch") = sFilter
        End If
        sSearch &= Session("admin_client_sSearch")

        Dim cnt As Object
        cnt = DSQLLookUp("select count(1) from UserMain" & sSearch)

        Dim TotalPages
        ' CLng rounds to the nearest integer, with halves going to the even number, so the check
        ' below adds a page when rounding went down. For example, 23 rows give 2 and then 3 pages,
        ' 25 rows give CLng(2.5)=2 and then 3, and 27 rows give 3 with nothing added.
        TotalPages = CLng(cnt / PageSize)
        If TotalPages * PageSize < cnt Then
            TotalPages = TotalPages + 1
        End If

        ' Figure out which page to display at the top of the screen
        Dim iPage As Integer = CInt(String.Format("0{0}", GetParam("iPage")))
        ' A missing iPage is parsed as "0" because of the leading zero added above, so it falls
        ' back to page 1, while "3" becomes "03" and gives 3.
        If iPage = 0 Then iPage = 1

        SetVar("iTotalCount", cnt)
        SetVar("iPageCount", TotalPages)
        SetVar("iPage", iPage)
        SetVar("Today", Today)
        SetVar("Yesterday", DateAdd(DateInterval.Day, -1, Today))

        If iPage > 1 Then
            ' Excludes the first PageSize*(iPage-1) UserNum values under the same filter and
            ' order, so page 3 excludes the top 20. The subquery is built from sSearch before this
            ' clause is appended, so it carries only the search filter.
            sSearch &= " And UserNum not in (Select top " & (PageSize * (iPage - 1)) & " UserNum From UserMain " & sSearch & sOrderBy & ")"
        End If

        strSelect = "select top " & PageSize & " * from UserMain "
        strSelect = strSelect & sSearch & sOrderBy

        ' 開始列出資料

        Dim dr As System.Data.OleDb.OleDbDataReader = ExecuteReader(strSelect)
        If dr.HasRows = False Then
            dr.Close()
            dr = Nothing
            SetVar("DListUserMain", "")
            Parse("UserMainNoRecords", False)
            Parse("FormUserMain", False)
            Exit Sub
        End If

        recPos = 0
        ' recPos caps output at PageSize rows, independent of the TOP in the query.
        While dr.Read And recPos < PageSize

            Dim Usernum = GetValue(dr, "usernum")
            Dim UserId = GetValue(dr, "UserId")
            Dim UserName = GetValue(dr, "UserName")
            Dim UserType = GetValue(dr, "UserType")
            Dim SignDate = GetValue(dr, "SignDate")
            Dim Status = GetValue(dr, "Status")

            SetVar("Usernum", Usernum)
            SetVar("UserId", UserId)
            SetVar("UserName", UserName)
            SetVar("UserType", UserType)
            SetVar("SignDate", SignDate)
            SetVar("Status", Status)

            ' Output row
            Parse("DListUserMain", True)
            ' Counts the rows emitted so far, which the loop condition compares against PageSize.
            recPos = recPos + 1
        End While

        dr.Close()
        dr = Nothing

        SetVar("PrevPage", iPage - 1)
        SetVar("NextPage", iPage + 1)

        ' On the first page the first-page navigator variable is set to an underscore, and the
        ' last-page variable is handled the same way below; the template decides what that value
        ' does.
        If iPage = 1 Then
            SetVar("NavigatorFirstPage", "_")
        End If

        If iPage = TotalPages Then
            SetVar("NavigatorLastPage", "_")
        End If

        ' Build the current page navigator seen at the bottom of the screen.
        ' While creating the navigator, put together the page index dropdown
        ' for when a user wants to skip pages
        Dim Navigator As String = ""
        Dim DropdownJump As String = ""
        Dim i As Integer
        ' Adds one entry per page. The current page is plain text in the navigator and preselected
        ' in the dropdown, and every other page becomes a ?iPage= link that depends on the
        ' session-saved filter. With zero rows this point is never reached, because the no-records
        ' branch exits first.
        For i = 1 To TotalPages

            If i = iPage Then
                Navigator &= i & "&nbsp;&nbsp;  "
                DropdownJump &= "<option value='" & i & "' selected>" & i
            Else
                Navigator &= "<a href=""?iPage=" & i & """>" & i & "</a>　"
                DropdownJump &= "<option value='" & i & "'>" & i
            End If

        Next

        ' Set the template variables to the above output
        SetVar("CurrentPage", Navigator)
        SetVar("DropdownCurrentPage", DropdownJump)

        ' Fill in form - end of db dump.
        SetVar("UserMainNoRecords", "")
        ' The no-records block is cleared before the form is rendered, which is the counterpart of
        ' the early exit above.
        Parse("FormUserMain", False)

    End Sub

    ''' <summary>
    ''' Gates the page on the "client" flag through CheckFlag.
    ''' </summary>
    Protected Overrides Sub CheckSecurity()
        CheckFlag("client")
    End Sub


End Class
