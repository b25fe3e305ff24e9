''' <summary>
''' Lists one page of online products, optionally narrowed by the LarCode and MidCode request
''' values, and fills the page template. Each page holds six rows ordered by AddDate descending,
''' then ProdNum, and later pages are reached by excluding earlier pages' rows in a subquery. Each
''' row's fields are set as template variables and added to the DListProdNew list. After the rows,
''' the previous and next links, numbered page links and a page dropdown are built, all carrying the
''' category values. When no rows match, only the no-records block is shown.
''' </summary>
Public Class sublist
    Inherits RainbowCartBaseForm
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("sublist")
        Dim Querystring, QueryMidTopic, QueryLarTopic
        Dim sSQL, PageSize
        Dim PageCount, RowCount As Integer
        Dim PageNumer As Integer, DropdownCurrentPage As String
        Dim dr As System.Data.OleDb.OleDbDataReader, SortField, OrderBy
        Dim PriceOriginal, ClickTimes, ProdID, subsLarCode
        Dim PageF, PageN, LarCode, MidCode

        LarCode = Request("LarCode")
        MidCode = Request("MidCode")

        ' The raw codes are kept for display and URL-encoded copies for links.
        SetVar("SubLar", LarCode)
        SetVar("SubLarEncode", Server.UrlEncode(LarCode))
        If MidCode <> "" Then
            SetVar("preMin", "&gt;")
        End If
        SetVar("SubMid", MidCode)
        SetVar("SubMidEncode", Server.UrlEncode(MidCode))

        If LarCode = "" Then
            SetVar("showALL", "全部商品")
        End If
        If LarCode <> "" Then
            QueryLarTopic = " and LarCode=" & ToSQL(LarCode, "Text") & " "
        End If
        If MidCode <> "" Then
            QueryMidTopic = " and MidCode=" & ToSQL(MidCode, "Text") & " "
        End If

        Querystring = ""
        OrderBy = ""
        sSQL = ""
        SortField = ""
        PageF = False

        PageSize = 6

        PageN = 0

        ' The count uses the same online and category filters as the listing, so the page total
        ' matches the pages actually served.
        RowCount = DLookUp("ProdMain", "count(1)", "online=true " & QueryLarTopic & QueryMidTopic)

        ' CLng rounds to even, so the quotient is topped up. 13 rows give 13/6≈2.17, rounded to 2,
        ' and since 12 < 13 it becomes 3. 9 rows give 1.5, rounded to 2, and since 12 ≥ 9 it stays
        ' 2.
        PageCount = CLng(RowCount / PageSize)
        If PageCount * PageSize < RowCount Then
            PageCount = PageCount + 1
        End If

        ' Prefixing 0 turns a missing iPage into "0", read as 0 and then set to page 1, while "3"
        ' becomes "03", read as 3.
        PageNumer = String.Format("0{0}", GetParam("iPage"))

        If PageNumer = 0 Then
            PageNumer = 1
        End If

        If PageNumer > 1 Then

            ' Page n skips the first 6×(n−1) product numbers in the same order, so page 3 excludes
            ' the top 12. The category filters appear both inside and outside the subquery so the
            ' skipped and returned sets match.
            Querystring = " where online=true And ProdNum not in (Select top " & PageSize * (PageNumer - 1) & " ProdNum From ProdMain Where online=true " & QueryLarTopic & QueryMidTopic & "order by AddDate desc,ProdNum)" & QueryLarTopic & QueryMidTopic
        Else
            Querystring = " where online=true " & QueryLarTopic & QueryMidTopic
        End If

        OrderBy = " order by AddDate desc,ProdNum"

        sSQL = "select top " & PageSize & " * from ProdMain "
        sSQL = sSQL & Querystring & OrderBy


        dr = ExecuteReader(sSQL)

        ' An empty result, including a page number past the last page, shows the no-records block
        ' and returns before any navigation is built.
        If Not dr.HasRows Then
            dr.Close()
            dr = Nothing
            SetVar("DListProdNew", "")
            Parse("ProdNewNoRecords", False)
            Parse("FormProdNew", False)
            Return
        End If

        PageSize = 6
        PageN = 0

        ' PageN counts the rows shown and is passed on as each row's index.
        Do While dr.Read And PageN < PageSize
            Dim ProdNum, ImgPrev, ImgPrevWidth, ImgPrevHeight, ProdName, ProdDisc, MemoSpec, PriceList


            ProdID = GetValue(dr, "ProdId")
            ImgPrev = GetValue(dr, "ImgPrev")
            ImgPrevWidth = GetValue(dr, "ImgPrevWidth")
            ImgPrevHeight = GetValue(dr, "ImgPrevHeight")
            ProdName = GetValue(dr, "ProdName")
            ProdDisc = GetValue(dr, "ProdDisc")
            MemoSpec = GetValue(dr, "MemoSpec")
            PriceList = GetValue(dr, "PriceList")
            ' A zero list price or zero quantity marks the product sold out; a zero price is then
            ' also shown as text instead of a number.
            If CInt(PriceList) = 0 Or CInt(GetValue(dr, "Quantity")) = 0 Then
                SetVar("Display", "style='display:none'")
                SetVar("Display2", "已售完")
            Else
                SetVar("Display", "")
                SetVar("Display2", "")
            End If
            If CInt(PriceList) = 0 Then
                PriceList = "售價未定"
            End If

            PriceOriginal = GetValue(dr, "PriceOrigin")
            ClickTimes = GetValue(dr, "ClickTimes")
            ProdNum = ToSQL(GetValue(dr, "ProdNum"), "Number")
            subsLarCode = ToSQL(GetValue(dr, "LarCode"), "Text")

            SetVar("ProdNewIndex", PageN)
            SetVar("ProdNewProdId", ProdID)
            SetVar("ProdNewImgPrev", ImgPrev)
            SetVar("ProdNewImgPrevWidth", ImgPrevWidth)
            SetVar("ProdNewImgPrevHeight", ImgPrevHeight)
            SetVar("ProdNewProdName", ProdName)
            SetVar("ProdNewMemoSpec", MemoSpec)
            SetVar("ProdNewProdDisc", ProdDisc)
            SetVar("ProdNewPriceList", PriceList)
            SetVar("ProdNewPriceOrigin", PriceOriginal)
            SetVar("ProdNewClickTimes", ClickTimes)
            ParseList("DListProdNew", "<TR>", "</TR>", PageN, 3)

            PageN = PageN + 1
        Loop

        dr.Close()
        dr = Nothing

        ' On page 1 the previous link carries 0, which the parsing above maps back to page 1.
        SetVar("PrevPage", CStr(PageNumer - 1) & "&LarCode=" & Server.UrlEncode(LarCode) & "&MidCode=" & Server.UrlEncode(MidCode))
        SetVar("NextPage", CStr(PageNumer + 1) & "&LarCode=" & Server.UrlEncode(LarCode) & "&MidCode=" & Server.UrlEncode(MidCode))


        If PageNumer = 1 Then
            SetVar("NavigatorFirstPage", "_")
        End If

        ' With a single page, both the first-page and last-page markers are set.
        If PageNumer = PageCount Then
            SetVar("NavigatorLastPage", "_")
        End If

        Dim CurrentPage As String, k As Integer

        CurrentPage = ""
        DropdownCurrentPage = ""

        ' The current page appears as plain text and as the selected option; every other page
        ' becomes a link that keeps the category values.
        For k = 1 To PageCount

            If k = PageNumer Then
                CurrentPage = CurrentPage & CStr(k) & "&nbsp;&nbsp;  "
                DropdownCurrentPage = DropdownCurrentPage & "<option value='" & CStr(k) & "' selected>" & CStr(k)
            Else
                CurrentPage = CurrentPage & "<a href='?iPage=" & CStr(k) & "&LarCode=" & Server.UrlEncode(LarCode) & "&MidCode=" & Server.UrlEncode(MidCode) & "'>" & CStr(k) & "</a>　"
                DropdownCurrentPage = DropdownCurrentPage & "<option value='" & CStr(k) & "'>" & CStr(k)
            End If


        Next

        SetVar("CurrentPage", CurrentPage)
        SetVar("DropdownCurrentPage", DropdownCurrentPage)

        SetVar("ProdNewNoRecords", "")
        Parse("FormProdNew", False)

    End Sub

End Class
