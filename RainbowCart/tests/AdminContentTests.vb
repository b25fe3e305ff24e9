''' <summary>Admin pages for members, grades, guestbook, messages, news, FAQ and marquee.</summary>
Public Class AdminContentTests
    Implements IClassFixture(Of Shop)

    ''' <summary>
    ''' xUnit gives every test in this class the same Shop, so rows one test inserts stay for the
    ''' next; that is why each test uses its own ids, names and mail addresses.
    ''' </summary>
    Private ReadOnly shop As Shop

    Public Sub New(ByVal shop As Shop)
        Me.shop = shop
    End Sub

    ''' <summary>
    ''' Writes the member straight into UserMain with password 'pw' and name equal to the id, then
    ''' reads UserNum back by UserId; ExecuteScalar takes the first matching row, so ids must not
    ''' repeat within the class.
    ''' </summary>
    Private Function AddMember(ByVal userid As String, ByVal mail As String, ByVal wantMessage As String) As Long
        shop.Exec("insert into UserMain(UserId, UserPassword, UserName, UserMail, UserType, WantMessage) values(?, 'pw', ?, ?, '一般會員', ?)", userid, userid, mail, wantMessage)
        Return CLng(shop.Scalar("select UserNum from UserMain where UserId=?", userid))
    End Function

    ' Members

    <Fact>
    Public Sub MemberMovedToAnotherGradeGetsThatDiscountInTheCart()
        ' A grade with discount 8. The cart checks below expect price × discount / 10, so the 1000
        ' product should show as 1000 × 8 / 10 = 800.
        shop.Exec("insert into Kou(UserType, UserKou) values('八折會員', 8)")
        shop.Exec("insert into ProdMain(ProdId, ProdName, PriceList, Online) values('GRADE1', '等級測試商品', 1000, 1)")
        Dim num As Long = AddMember("grade01", "grade01@example.com", "0")
        ' Posts the whole member form with only UserType changed to the new grade; the page's
        ' other fields are sent back as they were.
        Dim detail As String = shop.NewAdmin().Post("admin/admin_client_detail.aspx?Usernum=" & num, "UserType", "八折會員", "UserName", "grade01", "UserPassword", "pw",
                     "UserMail", "grade01@example.com", "ZipCode", "", "Address", "", "CompPhone", "", "Sex", "1", "Birthday", "",
                     "WantMessage", "0", "Memo", "", "Status", "正常", "send", "送出")
        ' Changing the grade is expected to copy that grade's discount from Kou onto the member
        ' row.
        Assert.Equal(8.0, CDbl(shop.Scalar("select UserKou from UserMain where UserNum=?", num)))
        ' The returned detail page must list the new grade exactly once in its drop-down.
        Assert.Single(Regex.Matches(detail, "<option value=""八折會員""").Cast(Of Match)())
        Dim member As Browser = shop.NewBrowser()
        member.SignIn("grade01", "pw")
        Dim cart As String = member.Get("addorder.aspx?ProdId=GRADE1")
        Assert.Contains("會員折扣：8.00", cart)
        Assert.Contains(">800<", cart)
    End Sub

    <Fact>
    Public Sub DeletedMemberCannotSignIn()
        Dim num As Long = AddMember("gone01", "gone01@example.com", "0")
        AddMember("stay01", "stay01@example.com", "0")
        Dim admin As Browser = shop.NewAdmin()
        ' A delete is a post of usernum with btnDelete; the list page that comes back must already
        ' leave the member out.
        Dim list As String = admin.Post("admin/admin_client.aspx", "usernum", CStr(num), "btnDelete", "刪除")
        Assert.DoesNotContain(">gone01<", list)
        ' The count leaves deleted members out, and a page link keeps the search.
        Assert.Contains("共 " & shop.Scalar("select count(*) from UserMain where Status<>'刪除'").ToString() & " 筆", list)
        ' Searching for the deleted id must then find nothing, and the plain GET of page 1 must
        ' still report 0 rows.
        admin.Post("admin/admin_client.aspx", "men", "gone01", "btnSearch", "搜尋")
        Assert.Contains("共 0 筆", admin.Get("admin/admin_client.aspx?iPage=1"))
        ' Deletion only sets Status; the row stays, which is why the count above filters on
        ' Status.
        Assert.Equal("刪除", shop.Scalar("select Status from UserMain where UserNum=?", num))
        Dim member As Browser = shop.NewBrowser()
        member.SignIn("gone01", "pw")
        ' A deleted member's sign-in ends on a URL carrying error=003.
        Assert.Contains("error=003", member.LastUrl)
    End Sub

    <Fact>
    Public Sub MailingListShowsOnlyMembersWhoWantMessages()
        ' WantMessage "1" opts in and "0" opts out; only the first mail address may appear on the
        ' mailing page.
        AddMember("mail01", "wants@example.com", "1")
        AddMember("mail02", "refuses@example.com", "0")
        Dim page As String = shop.NewAdmin().Get("admin/admin_mail.aspx")
        Assert.Contains("wants@example.com", page)
        Assert.DoesNotContain("refuses@example.com", page)
    End Sub

    <Fact>
    Public Sub GradeIsAddedChangedAndDeleted()
        Dim b As Browser = shop.NewAdmin()
        ' The add page answers with the grade list, where the new grade shows as an input value.
        Assert.Contains("value=""白金會員""", b.Post("admin/admin_grade_add.aspx", "UserType", "白金會員", "UserKou", "7", "btnAdd", "新增"))
        ' The page does not give the new ID to the test, so it is read from Kou by name.
        Dim id As String = CStr(shop.Scalar("select ID from Kou where UserType='白金會員'"))
        ' One post both renames the grade and sets a fractional discount, 6.5, which must come
        ' back unchanged.
        Dim page As String = b.Post("admin/admin_grade.aspx", "ID", id, "UserType", "鑽石會員", "UserKou", "6.5", "btnUpdate", "修改")
        Assert.Contains("value=""鑽石會員""", page)
        Assert.Contains("value=""6.5""", page)
        ' Deleting by ID returns the list, which must no longer hold the renamed grade.
        Assert.DoesNotContain("鑽石會員", b.Post("admin/admin_grade.aspx", "ID", id, "btnDelete", "刪除"))
    End Sub

    ' Guestbook and messages

    <Fact>
    Public Sub PublishedGuestbookReplyShowsOnSiteforumAndHiddenPostDoesNot()
        ' The rows start with Online values opposite to what the admin posts later set, so the
        ' forum result shows the posts changed the flag: after them 1 shows a post and 0 hides it.
        shop.Exec("insert into Feedback(UserName, Comments, Online) values('訪客甲', '請問何時出貨', '0')")
        shop.Exec("insert into Feedback(UserName, Comments, Online) values('訪客乙', '不公開的留言', '1')")
        Dim asked As String = CStr(shop.Scalar("select ID from Feedback where Comments='請問何時出貨'"))
        Dim hidden As String = CStr(shop.Scalar("select ID from Feedback where Comments='不公開的留言'"))
        Dim b As Browser = shop.NewAdmin()
        ' The reply field is named Replay on the form.
        b.Post("admin/admin_feedback_detail.aspx?id=" & asked, "Replay", "三天內出貨", "Online", "1", "btnUpdate", "送出")
        Dim list As String = b.Post("admin/admin_feedback_detail.aspx?id=" & hidden, "Replay", "", "Online", "0", "btnUpdate", "送出")
        ' Saving a post returns the list page, where the answered entry reads 已回覆.
        Assert.Contains("已回覆", list)
        Dim forum As String = shop.NewBrowser().Get("siteforum.aspx")
        Assert.Contains("請問何時出貨", forum)
        Assert.Contains("三天內出貨", forum)
        Assert.DoesNotContain("不公開的留言", forum)
    End Sub

    <Fact>
    Public Sub MessageSentWithAdminHandShowsAsNewInMymsgHand()
        AddMember("hand01", "hand01@example.com", "0")
        ' name picks the member and returnUrl is used in the script redirect the page writes after
        ' sending.
        Dim sent As String = shop.NewAdmin().Post("admin/admin_hand.aspx?name=hand01&returnUrl=admin_client.aspx", "neirong", "您的訂單已出貨")
        Assert.Contains("location='admin_client.aspx'", sent)
        Dim member As Browser = shop.NewBrowser()
        member.SignIn("hand01", "pw")
        ' (?s) lets .* cross line breaks, since the new!! mark and the text need not share a line.
        Assert.Matches("(?s)new!!.*您的訂單已出貨", member.Get("mymsg_hand.aspx"))
    End Sub

    <Fact>
    Public Sub WeekOldMessagesToTheAdministratorGoAndNewerOnesStay()
        ' Times come from SQLite's datetime with local time, 10 and 2 days back, addressed to 管理員.
        shop.Exec("insert into hand(name, neirong, riqi, fname) values('管理員', '十天前的訊息', datetime('now','localtime','-10 days'), 'm1')")
        shop.Exec("insert into hand(name, neirong, riqi, fname) values('管理員', '兩天前的訊息', datetime('now','localtime','-2 days'), 'm1')")
        Dim b As Browser = shop.NewAdmin()
        Assert.Contains("十天前的訊息", b.Get("admin/admin_message.aspx"))
        ' del=week removes only messages older than a week: the 10-day one goes and the 2-day one
        ' stays.
        Dim page As String = b.Get("admin/admin_message.aspx?del=week")
        Assert.DoesNotContain("十天前的訊息", page)
        Assert.Contains("兩天前的訊息", page)
    End Sub

    ' News, FAQ and marquee

    <Fact>
    Public Sub PublishedNewsShowsOnSiteNewsAndUnpublishedDoesNot()
        Dim b As Browser = shop.NewAdmin()
        ' Dates typed as a person types them, as Jet takes them for a date column.
        b.Post("admin/admin_news_add.aspx", "NewsTitle", "週年慶開跑", "NewsContain", "全館八折", "PubDate", Today.AddDays(-1).ToString("yyyy/M/d"),
               "OffDate", Today.AddDays(30).ToString("yyyy/M/d"), "btnAdd", "新增")
        Dim id As String = CStr(shop.Scalar("select NewsID from News where NewsTitle='週年慶開跑'"))
        Assert.Contains("週年慶開跑", shop.NewBrowser().Get("site_news.aspx"))
        ' btnOffline takes the item down and the storefront stops listing it; btnOnline below puts
        ' it back.
        Assert.Contains("已下架", b.Post("admin/admin_news.aspx", "id", id, "btnOffline", "下架"))
        Assert.DoesNotContain("週年慶開跑", shop.NewBrowser().Get("site_news.aspx"))
        b.Post("admin/admin_news.aspx", "id", id, "btnOnline", "發布")
        Assert.Contains("週年慶開跑", shop.NewBrowser().Get("site_news.aspx"))
    End Sub

    <Fact>
    Public Sub NewsAndGradeWithTextThatIsNoDateOrNumberAreNotStored()
        Dim b As Browser = shop.NewAdmin()
        b.Post("admin/admin_news_add.aspx", "NewsTitle", "新品上市", "NewsContain", "歡迎選購", "PubDate", Today.ToString("yyyy/M/d"),
               "OffDate", Today.AddDays(7).ToString("yyyy/M/d"), "btnAdd", "新增")
        ' With empty dates the add must store nothing, as the count of 0 checks.
        b.Post("admin/admin_news_add.aspx", "NewsTitle", "沒有日期", "NewsContain", "不該存入", "PubDate", "", "OffDate", "", "btnAdd", "新增")
        Assert.Equal(0L, shop.Scalar("select count(*) from News where NewsTitle='沒有日期'"))
        Assert.Contains("新品上市", b.Get("admin/admin_news.aspx"))

        b.Post("admin/admin_grade_add.aspx", "UserType", "九折會員", "UserKou", "9", "btnAdd", "新增")
        ' Likewise, an empty discount must leave no Kou row, while the valid 9 before it is
        ' stored.
        b.Post("admin/admin_grade_add.aspx", "UserType", "沒有折扣", "UserKou", "", "btnAdd", "新增")
        Assert.Equal(9.0, shop.Scalar("select UserKou from Kou where UserType='九折會員'"))
        Assert.Equal(0L, shop.Scalar("select count(*) from Kou where UserType='沒有折扣'"))
    End Sub

    <Fact>
    Public Sub FaqEntryAddedAndEditedShowsOnFaqPage()
        Dim b As Browser = shop.NewAdmin()
        ' A post without faqid creates an entry.
        b.Post("admin/admin_faq_content.aspx", "FaqClass", "付款方式", "FaqQuery", "可以刷卡嗎", "FaqAnswer", "可以", "send", "送出")
        Assert.Contains("可以刷卡嗎", shop.NewBrowser().Get("FAQ.aspx"))
        Dim id As String = CStr(shop.Scalar("select ID from faq where Query='可以刷卡嗎'"))
        ' With faqid the page loads that entry into the form.
        Assert.Contains("value=""可以刷卡嗎""", b.Get("admin/admin_faq_content.aspx?faqid=" & id))
        ' Posting with faqid changes the existing entry rather than adding another.
        b.Post("admin/admin_faq_content.aspx?faqid=" & id, "FaqClass", "付款方式", "FaqQuery", "可以刷卡嗎", "FaqAnswer", "接受各大信用卡", "send", "送出")
        Assert.Contains("接受各大信用卡", shop.NewBrowser().Get("FAQ.aspx"))
    End Sub

    <Fact>
    Public Sub MarqueeEntryIsAddedChangedAndDeleted()
        Dim b As Browser = shop.NewAdmin()
        Assert.Contains("value=""全館免運""", b.Post("admin/admin_ad_add.aspx", "Content", "全館免運", "Url", "http://example.com/", "target", "_blank", "btnAdd", "新增"))
        Dim id As String = CStr(shop.Scalar("select MarNum from Marquee where Content='全館免運'"))
        ' A second entry gives the list two rows, so the count of selected options below shows one
        ' per row.
        b.Post("admin/admin_ad_add.aspx", "Content", "新品上市", "Url", "http://example.com/new", "target", "_blank", "btnAdd", "新增")
        Dim page As String = b.Post("admin/admin_ad.aspx", "id", id, "Content", "免運到月底", "Url", "http://example.com/", "target", "_self", "btnUpdate", "修改")
        Assert.Contains("value=""免運到月底""", page)
        Assert.Equal("_self", shop.Scalar("select target from Marquee where MarNum=?", CLng(id)))
        ' Each row's list selects that row's own target only.
        Assert.Equal(2, Regex.Matches(page, " selected>").Count)
        ' Deleting by id returns the list without the changed entry.
        Assert.DoesNotContain("免運到月底", b.Post("admin/admin_ad.aspx", "id", id, "btnDelete", "刪除"))
    End Sub
End Class
