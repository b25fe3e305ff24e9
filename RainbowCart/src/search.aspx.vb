''' <summary>
''' Lists online products page by page, filtered by an optional category code and keyword, and fills
''' template variables for the result rows and the pager. The filters build one WHERE fragment that
''' is reused for the count, the paging subquery and the page query, so all three see the same rows.
''' Pages hold eight items sorted newest first, and later pages are reached by excluding the rows of
''' earlier pages with a TOP subquery. Category and keywords are carried into every pager link so
''' that moving between pages keeps the same search.
''' </summary>
Public Class search
    Inherits RainbowCartBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("search")
        Dim LarCode = GetParam("LarCode")
        Dim Keywords = Trim(GetParam("keywords"))
        Dim sqlWhere, sqlOrderBy, sql
        Dim SearchMap
        Dim Temp1, sentParam
        Dim CurrentPage As String
        Dim DropdownCurrentPage As String

        sqlWhere = ""
        sqlOrderBy = ""
        sql = ""
        Temp1 = ""
        '參數初始化
        Dim blnFound = False, iTotalCount, iPageCount As Integer, iLine = 8, i = 0, iPage As Integer
        '1、得到查詢地圖
        If LarCode <> "" Then
            sqlWhere = sqlWhere & " and LarCode=" & ToSQL(LarCode, "Text")
            SearchMap = "&gt;" & Server.HtmlEncode(LarCode)
        End If

        Dim word = Keywords
        ' Quotes are doubled so the keyword stays inside its SQL string literal; the unescaped
        ' Keywords is kept for display and links.
        word = Replace(word, "'", "''")
        If Keywords <> "" Then
            sqlWhere = sqlWhere & " and (ProdName like '%" & word & "%' or Model like '%" & word & "%' or ProdDisc like  '%" & word & "%')"
            SearchMap = SearchMap & "&gt;" & "「" & Server.HtmlEncode(Keywords) & "」商品"
        End If
        ' With no filter, the breadcrumb falls back to the all-products label.
        If (SearchMap = "") Then SearchMap = "&gt;所有商品"

        '3、得到總數及分頁數
        iTotalCount = DLookUp("ProdMain", "count(1)", "online=true " & sqlWhere)
        ' CLng rounds to even, so the check below adds a page whenever rounding went down; for
        ' example, 17 items give 2.125, which rounds to 2, and since 16 is less than 17 the count
        ' becomes 3; 20 items give 2.5, which rounds to 2, and this also becomes 3.
        iPageCount = CLng(iTotalCount / iLine)
        If iPageCount * iLine < iTotalCount Then iPageCount += 1
        '4、取得當前的頁數
        iPage = CInt(String.Format("0{0}", GetParam("iPage")))
        If iPage = 0 Then iPage = 1

        '組合SQL語句
        If iPage > 1 Then sqlWhere = sqlWhere & " And ProdNum not in (Select top " _
           & iLine * (iPage - 1) & " ProdNum From ProdMain Where online=true " & sqlWhere & " order by AddDate desc,ProdNum)"
        sqlOrderBy = " order by AddDate desc,ProdNum"

        sql = "select top " & iLine & " * from ProdMain Where online=true "

        '5、輸出查詢結果
        sql = sql & sqlWhere & sqlOrderBy
        Dim dr As OleDb.OleDbDataReader
        dr = ExecuteReader(sql)
        SetVar("iTotalCount", iTotalCount) '取得產品總數
        SetVar("iPageCount", iPageCount) '取得總頁數
        SetVar("SearchMap", SearchMap)
        ' With no rows, the empty-result block is rendered and the pager is never built.
        If Not dr.HasRows Then '不存在記錄時
            dr.Close()
            dr = Nothing
            SetVar("DListShowSearchResult", "")
            Parse("SearchResultNoRecords", False)
            Parse("FormSearchResult", False)
            Exit Sub
        End If
        ' The i < iLine guard caps output at one page, even though the query already limits the
        ' rows with TOP.
        While dr.Read And i < iLine
            Dim ProdId, ImgPrev, ImgPrevWidth, ImgPrevHeight, ProdName, ProdDisc, PriceList, PriceOrigin, ClickTimes, ProdNum, LarCode2
            ProdId = GetValue(dr, "ProdId")
            ImgPrev = GetValue(dr, "ImgPrev")
            ImgPrevWidth = GetValue(dr, "ImgPrevWidth")
            ImgPrevHeight = GetValue(dr, "ImgPrevHeight")
            ProdName = GetValue(dr, "ProdName")
            ProdDisc = GetValue(dr, "ProdDisc")
            Dim MemoSpec = GetValue(dr, "MemoSpec")
            PriceList = GetValue(dr, "PriceList")
            ' A zero price or zero stock hides the buy control and shows the sold-out label.
            If (CInt(PriceList) = 0) Or (CInt(GetValue(dr, "Quantity")) = 0) Then
                SetVar("Display", "style='display:none'")
                SetVar("Display2", "已售完")
            Else
                SetVar("Display", "")
                SetVar("Display2", "")
            End If
            ' The price is replaced by the price-not-set text only after the numeric checks above,
            ' since CInt would fail on that text.
            If CInt(PriceList) = 0 Then PriceList = "售價未定"
            PriceOrigin = GetValue(dr, "PriceOrigin")
            ClickTimes = GetValue(dr, "ClickTimes")
            ProdNum = ToSQL(GetValue(dr, "ProdNum"), "Number")
            LarCode2 = ToSQL(GetValue(dr, "LarCode"), "Text")
            '4、輸出
            SetVar("SearchResultIndex", i)
            SetVar("SearchResultProdId", ProdId)
            SetVar("SearchResultImgPrev", ImgPrev)
            SetVar("SearchResultImgPrevWidth", ImgPrevWidth)
            SetVar("SearchResultImgPrevHeight", ImgPrevHeight)
            SetVar("SearchResultProdName", ProdName)
            ' The spec memo is only filled when the SearchShowFullResult setting is true.
            If ToBoolean(getConfig("SearchShowFullResult")) Then
                SetVar("SearchResultMemoSpec", MemoSpec)
            End If
            SetVar("SearchResultProdDisc", ProdDisc)
            SetVar("SearchResultPriceList", PriceList)
            SetVar("SearchResultPriceOrigin", PriceOrigin)
            SetVar("SearchResultClickTimes", ClickTimes)
            Parse("DListShowSearchResult", True)
            i += 1
        End While
        dr.Close()
        dr = Nothing
        '6、產生分页
        If LarCode <> "" Then sentParam = "&LarCode=" & Server.UrlEncode(LarCode)
        If Keywords <> "" Then sentParam = sentParam & "&keywords=" & Server.UrlEncode(Keywords)
        SetVar("PrevPage", iPage - 1 & sentParam)
        SetVar("NextPage", iPage + 1 & sentParam)
        ' The "_" markers flag the first and last pages so the template can disable those
        ' navigation links.
        If iPage = 1 Then SetVar("NavigatorFirstPage", "_")
        If iPage = iPageCount Then SetVar("NavigatorLastPage", "_")

        CurrentPage = ""
        DropdownCurrentPage = ""
        Dim ind As Integer
        ' The current page appears as plain text and as the selected dropdown option, while every
        ' other page becomes a link that keeps the filters.
        For ind = 1 To iPageCount
            If ind = iPage Then
                CurrentPage = CurrentPage & ind & "&nbsp;&nbsp;  "
                DropdownCurrentPage = DropdownCurrentPage & "<option value='" & ind & "' selected>" & ind
            Else
                CurrentPage = CurrentPage & "<a href=""?iPage=" & ind & sentParam & """>" & ind & "</a>　"
                DropdownCurrentPage = DropdownCurrentPage & "<option value='" & ind & "'>" & ind
            End If
        Next

        SetVar("sentparam", sentParam)
        SetVar("CurrentPage", CurrentPage)
        SetVar("DropdownCurrentPage", DropdownCurrentPage)
        SetVar("ShowSearchResultNoRecords", "")
        Parse("FormSearchResult", False)
    End Sub


End Class
