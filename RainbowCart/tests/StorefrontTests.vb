''' <summary>Storefront layout, catalogue and content pages, opened as a new visitor opens them.</summary>
Public Class StorefrontTests
    Implements IClassFixture(Of Shop)

    ''' <summary>
    ''' xUnit builds one Shop per test class and shares it among that class's tests, so rows from
    ''' one test stay for the others; each test uses its own product ids to keep its assertions
    ''' apart.
    ''' </summary>
    Private ReadOnly shop As Shop

    Public Sub New(ByVal shop As Shop)
        Me.shop = shop
    End Sub

    ''' <summary>
    ''' Inserts one online product with a fixed origin price of 200, a list price of 150 and
    ''' placeholder images. Its name, model and description are the id with a prefix, so tests can
    ''' search for it or match it. The tests below use remark "1" for the best-goods page and tejia
    ''' "1" for the on-sale page, and addDate sets its place in the new-goods order. It is Friend
    ''' Shared so that NewGoodsPagingTests can reuse it.
    ''' </summary>
    Friend Shared Sub AddProduct(ByVal shop As Shop, ByVal id As String, Optional ByVal lar As String = "雜貨", Optional ByVal mid As String = "其他",
                                 Optional ByVal quantity As Integer = 5, Optional ByVal remark As String = "0", Optional ByVal tejia As String = "0",
                                 Optional ByVal addDate As String = "2020-01-01 00:00:00")
        shop.Exec("insert into ProdMain(ProdId, ProdName, Model, PriceOrigin, PriceList, LarCode, MidCode, ProdDisc, ImgPrev, ImgFull, Quantity, Remark, tejia, Online, AddDate) " &
                  "values(?, ?, ?, 200, 150, ?, ?, ?, 'pic/none.gif', 'pic/none_D.gif', ?, ?, ?, 1, ?)",
                  id, "品名" & id, "型號" & id, lar, mid, "說明" & id, quantity, remark, tejia, addDate)
    End Sub

    <Fact>
    Public Sub SoldOutProductShowsSoldOutAndHidesItsBuyLink()
        ' Quantity 0 makes the product sold out; search still lists it but hides its buy link with
        ' display:none rather than dropping the link.
        AddProduct(shop, "so1", quantity:=0)
        Dim html As String = shop.NewBrowser().Get("search.aspx?keywords=品名so1")
        Assert.Contains("已售完", html)
        Assert.Contains("<a href=""addorder.aspx?ProdId=so1"" style='display:none'>", html)
    End Sub

    <Fact>
    Public Sub BestGoodsAndOnSaleShowOnlyTheirOwn()
        ' Each product carries only one of the two flags, so each page must show its own and leave
        ' the other out.
        AddProduct(shop, "bg1", remark:="1")
        AddProduct(shop, "os1", tejia:="1")
        Dim browser As Browser = shop.NewBrowser()
        Dim best As String = browser.Get("bestgoods.aspx"), sale As String = browser.Get("onsale.aspx")
        Assert.Contains("addorder.aspx?ProdId=bg1", best)
        Assert.DoesNotContain("addorder.aspx?ProdId=os1", best)
        Assert.Contains("addorder.aspx?ProdId=os1", sale)
        Assert.DoesNotContain("addorder.aspx?ProdId=bg1", sale)
    End Sub

    <Fact>
    Public Sub SubListShowsOneCategorysProducts()
        ' Two mid categories under one large category; bk1 is in a different large category and
        ' must stay out of both lists.
        shop.Exec("insert into ProdClass(LarSeq, LarCode, MidSeq, MidCode) values(1, '家電', 1, '電視'), (1, '家電', 2, '冰箱')")
        AddProduct(shop, "tv1", "家電", "電視")
        AddProduct(shop, "fr1", "家電", "冰箱")
        AddProduct(shop, "bk1", "書籍", "小說")
        Dim browser As Browser = shop.NewBrowser()
        ' The left menu links to the category, and the category page holds its products only.
        Assert.Contains("sublist.aspx?LarCode=%e5%ae%b6%e9%9b%bb&MidCode=%e9%9b%bb%e8%a6%96", browser.Get("main.aspx"))
        ' With LarCode alone the page covers every mid category under it, so both tv1 and fr1
        ' appear.
        Dim lar As String = browser.Get("sublist.aspx?LarCode=%e5%ae%b6%e9%9b%bb")
        Assert.Contains("addorder.aspx?ProdId=tv1", lar)
        Assert.Contains("addorder.aspx?ProdId=fr1", lar)
        Assert.DoesNotContain("addorder.aspx?ProdId=bk1", lar)
        ' Adding MidCode narrows the list to one mid category, so fr1 drops out.
        Dim midList As String = browser.Get("sublist.aspx?LarCode=%e5%ae%b6%e9%9b%bb&MidCode=%e9%9b%bb%e8%a6%96")
        Assert.Contains("addorder.aspx?ProdId=tv1", midList)
        Assert.DoesNotContain("addorder.aspx?ProdId=fr1", midList)
    End Sub

    <Fact>
    Public Sub SearchFindsTheKeywordOnly()
        AddProduct(shop, "sr1")
        AddProduct(shop, "sr2")
        Dim browser As Browser = shop.NewBrowser()
        ' The keyword is sr1's whole generated name, so one product matches and the count line
        ' reads 1.
        Dim html As String = browser.Get("search.aspx?keywords=品名sr1")
        Assert.Contains("共 1 項商品", html)
        Assert.Contains("addorder.aspx?ProdId=sr1", html)
        Assert.DoesNotContain("addorder.aspx?ProdId=sr2", html)
        ' A keyword that matches nothing gives the no-match message in place of a list.
        Assert.Contains("找不到符合的商品", browser.Get("search.aspx?keywords=nothing-like-this"))
    End Sub

    <Fact>
    Public Sub ProductPageCountsTheViewAndListsRelatedProducts()
        ' pc1 and pc2 share both category codes, and pc2 is expected among pc1's related products.
        AddProduct(shop, "pc1", "相機", "單眼")
        AddProduct(shop, "pc2", "相機", "單眼")
        ' An extra image for pc1, which its product page must show along with the main fields.
        shop.Exec("insert into FileOther(ProdId, FilePath) values('pc1', 'pic/pc1-side.gif')")
        Dim browser As Browser = shop.NewBrowser()
        Dim html As String = browser.Get("product_content.aspx?ProdId=pc1")
        Assert.Contains("型號pc1", html)
        Assert.Contains("pic/pc1-side.gif", html)
        ' Cuts the page from the related heading onward, so the check that pc1 is absent covers
        ' only the related list, not the page's own links to pc1.
        Dim related As String = html.Substring(html.IndexOf("<h4>相關商品</h4>"))
        Assert.Contains("product_content.aspx?ProdId=pc2", related)
        Assert.DoesNotContain("ProdId=pc1", related)
        ' This is pc1's first view, so the counter goes to 1; counts come back from Scalar as
        ' Long.
        Assert.Equal(1L, shop.Scalar("select ClickTimes from ProdMain where ProdId='pc1'"))
        ' An unknown id yields the not-found message.
        Assert.Contains("查無此商品", browser.Get("product_content.aspx?ProdId=no-such"))
    End Sub

    <Fact>
    Public Sub SiteNewsHidesExpiredNews()
        ' Both rows are online and have the same PubDate; only OffDate differs, one in the future
        ' and one in the past.
        shop.Exec("insert into News(NewsTitle, NewsContain, PubDate, OffDate, Online, uup) values" &
                  "('現行消息', '內容', '2020-01-01 00:00:00', '2099-01-01 00:00:00', 1, 0), ('過期消息', '內容', '2020-01-01 00:00:00', '2021-01-01 00:00:00', 1, 0)")
        Dim html As String = shop.NewBrowser().Get("site_news.aspx")
        Assert.Contains("現行消息", html)
        Assert.DoesNotContain("過期消息", html)
    End Sub

    <Fact>
    Public Sub FaqGroupsQuestionsByClass()
        ' The insert order mixes classes, but the page must group them by class, keep insert order
        ' within a class and restart numbering at 1 in each group.
        shop.Exec("insert into faq(Class, Query, Answer) values('付款', '如何付款', '匯款'), ('運送', '多久到貨', '三天'), ('付款', '可刷卡嗎', '可以')")
        Dim html As String = shop.NewBrowser().Get("FAQ.aspx")
        ' The \s* parts allow only whitespace, so the dt/dd order inside each dl is checked
        ' strictly; [\s\S]* lets any markup come between the two groups.
        Assert.Matches("付款</h4>\s*<dl>\s*<dt>1\. 如何付款</dt>\s*<dd>匯款</dd>\s*<dt>2\. 可刷卡嗎</dt>[\s\S]*運送</h4>\s*<dl>\s*<dt>1\. 多久到貨", html)
    End Sub

    <Fact>
    Public Sub PageShowsAContentPage()
        ' page=N reads config pageN_Name for the heading and pageN for the body; the body must
        ' come out as raw HTML.
        shop.Exec("insert into config(config_variable, config_value) values('page3_Name', '購物說明'), ('page3', '<p>先加入會員</p>')")
        Dim html As String = shop.NewBrowser().Get("page.aspx?page=3")
        Assert.Contains("<h3>購物說明</h3>", html)
        Assert.Contains("<p>先加入會員</p>", html)
    End Sub

    <Fact>
    Public Sub GuestbookKeepsAPostOnlyWithTheRightCode()
        Dim browser As Browser = shop.NewBrowser()
        ' Loads a code into the session first, so the wrong value "----" is compared against a
        ' real code.
        browser.ReadVerifyCode()
        Assert.Contains("驗證碼錯誤", browser.Post("siteforum.aspx", "send", "ok", "name", "訪客甲", "email", "a@example.com", "comments", "錯碼留言", "online", "1", "verifycode", "----"))
        Assert.Equal(0L, shop.Scalar("select count(1) from Feedback where Comments='錯碼留言'"))
        Dim code As String = browser.ReadVerifyCode()
        Dim html As String = browser.Post("siteforum.aspx", "send", "ok", "name", "訪客乙", "email", "b@example.com", "comments", "正確留言", "online", "1", "verifycode", code)
        Assert.Contains("正確留言", html)
        ' Online is kept as the text "1", so Scalar returns a string here, while counts come back
        ' as Long.
        Assert.Equal("1", shop.Scalar("select Online from Feedback where Comments='正確留言'"))
        ' A code is good for one post, and a visitor who never loaded one has none to match an empty field.
        Assert.Contains("驗證碼錯誤", browser.Post("siteforum.aspx", "send", "ok", "name", "訪客乙", "email", "b@example.com", "comments", "重送留言", "online", "1", "verifycode", code))
        Assert.Contains("驗證碼錯誤", shop.NewBrowser().Post("siteforum.aspx", "send", "ok", "name", "訪客丙", "email", "c@example.com", "comments", "空碼留言", "online", "1", "verifycode", ""))
        Assert.Equal(0L, shop.Scalar("select count(1) from Feedback where Comments in ('重送留言', '空碼留言')"))
    End Sub

    <Fact>
    Public Sub GuestbookShowsEachReply()
        ' Only the older row has a reply; the newer one has null reply fields, and the page must
        ' show both.
        shop.Exec("insert into Feedback(UserName, Comments, Online, Replay, Replayer, Postdate) values" &
                  "('甲', '舊的問題', '1', '舊的回覆', 'admin', '2001-01-01'), ('乙', '新的問題', '1', null, null, '2001-01-02')")
        Dim html As String = shop.NewBrowser().Get("siteforum.aspx")
        Assert.Contains("新的問題", html)
        Assert.Contains("舊的回覆", html)
    End Sub

    <Fact>
    Public Sub DefaultGoesToMainOrToPortal()
        Dim browser As Browser = shop.NewBrowser()
        ' With UsedCustomHome off, default sends the browser on to main; LastUrl is the address
        ' after redirects.
        browser.Get("default.aspx")
        Assert.EndsWith("/main.aspx", browser.LastUrl)
        ' Switches the custom home on in the shared shop; the Finally turns it off again even if
        ' an assert fails, so the other tests still land on main.aspx.
        shop.Exec("update config set config_value='True' where config_variable='UsedCustomHome'")
        Try
            Assert.Contains("<p>歡迎光臨我的網路商店！</p>", browser.Get("default.aspx"))
            Assert.EndsWith("/portal.aspx", browser.LastUrl)
        Finally
            shop.Exec("update config set config_value='False' where config_variable='UsedCustomHome'")
        End Try
    End Sub

    <Fact>
    Public Sub FooterCountsANewVisitorOnce()
        ' Group 1 is the total visit count and group 2 is the number online.
        Dim counts = Function(html As String) Regex.Match(html, "瀏覽人次：(\d+) \| 線上人數：(\d+)").Groups
        Dim first As Browser = shop.NewBrowser()
        Dim a = counts(first.Get("main.aspx"))
        ' A second load from the same browser and session must leave both counts unchanged.
        Dim b = counts(first.Get("main.aspx"))
        Assert.Equal(a(1).Value, b(1).Value)
        Assert.Equal(a(2).Value, b(2).Value)
        ' A new browser is a new visitor, so both counts rise by exactly 1; for example, 7 and 2
        ' become 8 and 3.
        Dim c = counts(shop.NewBrowser().Get("main.aspx"))
        Assert.Equal(CInt(a(1).Value) + 1, CInt(c(1).Value))
        Assert.Equal(CInt(a(2).Value) + 1, CInt(c(2).Value))
    End Sub
End Class

''' <summary>Paging on a shop of its own, where the totals are known.</summary>
Public Class NewGoodsPagingTests
    Implements IClassFixture(Of Shop)

    ''' <summary>
    ''' This class gets its own Shop fixture, so products from StorefrontTests do not enter the page
    ''' totals.
    ''' </summary>
    Private ReadOnly shop As Shop

    Public Sub New(ByVal shop As Shop)
        Me.shop = shop
    End Sub

    <Fact>
    Public Sub ThirteenProductsGiveThreePagesOfSix()
        ' AddDate moves forward one day per id, so ng13 is the newest and ng01 the oldest.
        For i As Integer = 1 To 13
            StorefrontTests.AddProduct(shop, "ng" & i.ToString("00"), addDate:=String.Format("2020-01-{0:00} 00:00:00", i))
        Next
        ' At six per page, 13 products fill pages of 6, 6 and 1; page 2's selector must offer 3
        ' and nothing past it.
        Dim html As String = shop.NewBrowser().Get("newgoods.aspx?iPage=2")
        Assert.Contains("<option value='3'>3", html)
        Assert.DoesNotContain("<option value='4'>", html)
        ' The 7th to 12th newest are ng07 down to ng02.
        Dim ids = Regex.Matches(html, "addorder\.aspx\?ProdId=(ng\d\d)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value)
        ' Page 2 skips the six newest, ng13 to ng08, and lists the next six newest first; ng01 is
        ' left for page 3.
        Assert.Equal({"ng07", "ng06", "ng05", "ng04", "ng03", "ng02"}, ids)
    End Sub
End Class
