''' <summary>
''' Renders one page of online news whose PubDate has passed and whose OffDate has not, ten items
''' per page, ordered by uup and then PubDate descending. DLookUp counts the matching rows to size
''' the pager. A later page excludes the earlier pages' NewsIds with a NOT IN subquery that uses the
''' same filter and ordering, then takes the top ten of what remains. The page links and dropdown
''' options are built as HTML strings for the template.
''' </summary>
Public Class site_news
    Inherits RainbowCartBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("site_news")

        Dim sSQLCmd, rsData As System.Data.OleDb.OleDbDataReader
        Dim dLastModify, bBrowse, bNoRecords, Index, Total
        Dim CurrentPage As String, DropdownCurrentPage As String, lShowNewsPerPage As Object, lCurrentPage As Integer
        Dim lCount As Integer, lPageCount As Integer
        Dim fldNewsID
        Dim filed_rownum, requery_or_requeryrownum, filed_rownum_others
        Dim strSQL, filter_sortColumsSQL, filter_condition

        filter_sortColumsSQL = ""
        ' Starts with " and" so it can follow "where online=true" both in the count and in the
        ' queries.
        filter_condition = " and now()<OffDate and now()>=PubDate"
        filter_sortColumsSQL = " order by uup desc,Pubdate desc"
        requery_or_requeryrownum = ""
        dLastModify = ""
        strSQL = ""
        bNoRecords = False
        lShowNewsPerPage = 10
        Index = 0

        strSQL = "select * from News where online=true"
        lCount = DLookUp("News", "count(1)", "online=true " & filter_condition)
        ' CLng rounds half to even and the next line adds a page when rows are left over. With 25
        ' rows, 2.5 becomes 2, and since 20 < 25 the result is 3 pages.
        lPageCount = CLng(lCount / lShowNewsPerPage)
        If lPageCount * lShowNewsPerPage < lCount Then lPageCount = lPageCount + 1
        ' The "0" prefix turns a missing iPage into "0", which the next line maps to page 1, while
        ' "3" becomes "03", which is 3.
        lCurrentPage = CInt(String.Format("0{0}", GetParam("iPage")))
        If lCurrentPage = 0 Then lCurrentPage = 1
        If lCurrentPage > 1 Then
            ' Page 3 excludes the top 20 NewsIds under the same filter and order. The subquery
            ' embeds filter_condition as it stood before this append.
            filter_condition = filter_condition & " And NewsId not in (Select top " & (lShowNewsPerPage) * (lCurrentPage - 1) & " NewsId From News Where online=true " & filter_condition & filter_sortColumsSQL & " )"
        End If
        strSQL = "select top " & lShowNewsPerPage & " * from News Where online=true "
        strSQL = strSQL & filter_condition & filter_sortColumsSQL
        rsData = ExecuteReader(strSQL)
        SetVar("iTotalCount", lCount)
        SetVar("iPageCount", lPageCount)
        If Not rsData.HasRows Then
            rsData.Close()
            rsData = Nothing
            SetVar("DListNews", "")
            Parse("NewsNoRecords", False)
            Parse("FormNews", False)
            Exit Sub
        End If
        ' Index caps the output at one page even if the query returns more rows.
        Do While rsData.Read() And Index < lShowNewsPerPage
            Dim NewsIndex, NewsTitle, NewsContain
            fldNewsID = GetValue(rsData, "NewsID")
            NewsTitle = GetValue(rsData, "NewsTitle")
            NewsContain = GetValue(rsData, "NewsContain")
            SetVar("NewsIndex", fldNewsID)
            SetVar("NewsTitle", NewsTitle)
            SetVar("NewsContain", NewsContain)
            Parse("DListShowNews")
            Index = Index + 1
        Loop
        rsData.Close()
        rsData = Nothing
        '分頁
        SetVar("PrevPage", lCurrentPage - 1)
        SetVar("NextPage", lCurrentPage + 1)
        If lCurrentPage = 1 Then
            SetVar("NavigatorFirstPage", "_")
        End If

        If lCurrentPage = lPageCount Then
            SetVar("NavigatorLastPage", "_")
        End If

        CurrentPage = ""
        DropdownCurrentPage = ""
        ' The current page is plain text and every other page is a link carrying iPage. The
        ' dropdown marks the current page as selected.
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

        SetVar("ShowNewsNoRecords", "")
        Parse("FormNews", False)
    End Sub

End Class
