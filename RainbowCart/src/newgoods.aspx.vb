''' <summary>
''' Renders one page of online products, newest first, six per page, with numbered page links and a
''' page dropdown. The DLookUp count sets the page total, the requested page is fetched by skipping
''' earlier pages with a NOT IN subquery over the same ordering, and each row is pushed into the
''' template through SetVar and ParseList before the navigator is built and the form parsed.
''' </summary>
Public Class newgoods
    Inherits RainbowCartBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        InitBaseForm("newgoods")

        Dim sInSQL, sOrderSQL, sSQL
        sInSQL = ""
        sOrderSQL = ""
        sSQL = ""
        Dim bHasSearch = False
        Dim MaxRec
        MaxRec = 6
        Dim iCountRec = 0

        Dim rslist As OleDb.OleDbDataReader
        Dim rowcount As Integer = DLookUp("ProdMain", "count(1)", "online=true")

        ' The quotient is rounded to the nearest whole number and bumped if pages still fall
        ' short, e.g. 14 rows: 14/6 rounds to 2, 12 < 14 so 3 pages; 16 rows: rounds to 3, no
        ' bump.
        Dim StoreMaxPage As Integer = CLng(rowcount / MaxRec)      '店内商品集总页数
        If StoreMaxPage * MaxRec < rowcount Then
            StoreMaxPage = StoreMaxPage + 1
        End If


        '以下是处理分页状态
        Dim iPage As Integer = String.Format("0{0}", GetParam("iPage"))

        ' The leading '0' prepended above turns a missing iPage into 0, which becomes page 1,
        ' while '3' becomes '03', i.e. 3.
        If iPage = 0 Then iPage = 1
        If iPage > 1 Then
            ' Page 3 excludes the first 12 ProdNum values, so TOP 6 returns rows 13 to 18; ProdNum
            ' breaks AddDate ties so the subquery and the outer query share one order.
            sInSQL = " where online=true And ProdNum not in (Select top " & MaxRec * (iPage - 1) & " ProdNum From ProdMain Where online=true order by AddDate desc,ProdNum)"
        Else
            sInSQL = " where online=true "
        End If
        sOrderSQL = " order by AddDate desc,ProdNum"
        sSQL = "select top " & MaxRec & " * from ProdMain "
        sSQL = sSQL & sInSQL & sOrderSQL
        rslist = ExecuteReader(sSQL)
        ' An empty page renders the no-records block and exits before the navigator is built.
        If Not rslist.HasRows Then
            rslist.Close()
            rslist = Nothing
            SetVar("DListProdNew", "")
            Parse("ProdNewNoRecords", False)
            Parse("FormProdNew", False)
            Exit Sub
        End If


        MaxRec = 6
        iCountRec = 0

        Dim ProdId
        Dim ImgPrev, ImgPrevWidth, ImgPrevHeight
        Dim ProdName, ProdDisc, MemoSpec, PriceList, PriceOrigin, ClickTimes, LarCode
        While (rslist.Read() And (iCountRec < MaxRec))
            ProdId = GetValue(rslist, "ProdId")
            ImgPrev = GetValue(rslist, "ImgPrev")
            ImgPrevWidth = GetValue(rslist, "ImgPrevWidth")
            ImgPrevHeight = GetValue(rslist, "ImgPrevHeight")
            ProdName = GetValue(rslist, "ProdName")
            ProdDisc = GetValue(rslist, "ProdDisc")
            MemoSpec = GetValue(rslist, "MemoSpec")
            PriceList = GetValue(rslist, "PriceList")
            ' Zero price or zero stock hides the element bound to Display and shows the sold-out
            ' text.
            If CInt(PriceList) = 0 Or CInt(GetValue(rslist, "Quantity")) = 0 Then
                SetVar("Display", "style='display:none'")
                SetVar("Display2", "已售完")
            Else
                SetVar("Display", "")
                SetVar("Display2", "")
            End If
            ' This must follow the check above, which converts PriceList to a number; once
            ' replaced by the not-priced text it no longer converts.
            If CInt(PriceList) = 0 Then
                PriceList = "售價未定"
            End If
            PriceOrigin = GetValue(rslist, "PriceOrigin")
            ClickTimes = GetValue(rslist, "ClickTimes")
            Dim ProdNum = ToSQL(GetValue(rslist, "ProdNum"), "Number")
            LarCode = ToSQL(GetValue(rslist, "LarCode"), "Text")
            SetVar("ProdNewIndex", iCountRec)
            SetVar("ProdNewProdId", ProdId)

            SetVar("ProdNewImgPrev", ImgPrev)
            SetVar("ProdNewImgPrevWidth", ImgPrevWidth)
            SetVar("ProdNewImgPrevHeight", ImgPrevHeight)

            SetVar("ProdNewProdName", ProdName)
            SetVar("ProdNewMemoSpec", MemoSpec)
            SetVar("ProdNewProdDisc", ProdDisc)
            SetVar("ProdNewPriceList", PriceList)
            SetVar("ProdNewPriceOrigin", PriceOrigin)
            SetVar("ProdNewClickTimes", ClickTimes)
            ' iCountRec is passed as the item's position together with 3 and the row tags; how
            ' items are laid out is decided inside ParseList.
            ParseList("DListProdNew", "<TR>", "</TR>", iCountRec, 3)
            iCountRec += 1
        End While

        rslist.Close()
        rslist = Nothing

        SetVar("PrevPage", iPage - 1)
        SetVar("NextPage", iPage + 1)

        If iPage = 1 Then
            SetVar("NavigatorFirstPage", "_")
        End If
        If iPage = StoreMaxPage Then
            SetVar("NavigatorLastPage", "_")
        End If

        Dim sCurrentPage As String = ""
        Dim sOptionPage As String = ""
        Dim i As Integer
        ' The current page appears as plain text and as the selected option; every other page
        ' becomes a ?iPage= link and an unselected option.
        For i = 1 To StoreMaxPage
            If i = iPage Then
                sCurrentPage = sCurrentPage & CStr(i) & "&nbsp;&nbsp;  "
                sOptionPage = sOptionPage & "<option value='" & CStr(i) & "' selected>" & CStr(i)
            Else
                sCurrentPage = sCurrentPage & "<a href=""?iPage=" & CStr(i) & """>" & CStr(i) & "</a>　"
                sOptionPage = sOptionPage & "<option value='" & CStr(i) & "'>" & CStr(i)
            End If
        Next
        SetVar("CurrentPage", sCurrentPage)
        SetVar("DropdownCurrentPage", sOptionPage)

        SetVar("ProdNewNoRecords", "")
        Parse("FormProdNew", False)

    End Sub

End Class
