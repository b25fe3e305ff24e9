''' <summary>
''' Drives the shop's admin area end to end, each test acting through Browsers against the one Shop
''' this class shares. The areas covered are sign-in with the picture code, access by flag, site
''' settings, the custom home and content pages, administrator accounts, clearing one table, and
''' licence registration. Config rows and the database carry over between tests, so the test that
''' sets SerialNo and UrlHash clears both before it ends. The registration and start-up tests reach
''' the licence service whose port the Shop wrote into web.config; that service records each POST in
''' run/licence.log, and the start-up test counts those lines.
''' </summary>
Public Class AdminTests
    Implements IClassFixture(Of Shop)

    Private ReadOnly shop As Shop

    Public Sub New(ByVal shop As Shop)
        Me.shop = shop
    End Sub

    <Fact>
    Public Sub SignInWithCodeFromPictureAndWrongPasswordRefused()
        Dim admin As Browser = shop.NewBrowser()
        ' AdminSignIn uses admin/admin by default and must land on admin.aspx, whose page shows
        ' 授權序號.
        Assert.Contains("授權序號", admin.AdminSignIn())
        Assert.EndsWith("admin/admin.aspx", admin.LastUrl)

        Dim other As Browser = shop.NewBrowser()
        ' A wrong password keeps the visitor on the login page with the error text.
        Assert.Contains("帳號/密碼 錯誤!!", other.AdminSignIn("admin", "wrong"))
        Assert.Contains("admin_login.aspx", other.LastUrl)

        ' A session that never loaded a code has none to match an empty field, and a code is good for one try.
        Dim fresh As Browser = shop.NewBrowser()
        ' This Browser never loaded verifycode.aspx, so an empty code field must be refused with
        ' error=010.
        fresh.Post("admin/admin_login.aspx", "username", "admin", "password", "admin", "verifycode", "", "btnLogin", "登入")
        Assert.Contains("error=010", fresh.LastUrl)
        Dim code As String = fresh.ReadVerifyCode()
        fresh.Post("admin/admin_login.aspx", "username", "admin", "password", "wrong", "verifycode", code, "btnLogin", "登入")
        ' The password is right this time, so error=010 here can only come from reusing the code.
        fresh.Post("admin/admin_login.aspx", "username", "admin", "password", "admin", "verifycode", code, "btnLogin", "登入")
        Assert.Contains("error=010", fresh.LastUrl)
    End Sub

    <Fact>
    Public Sub PageWithoutSignInGoesToLoginAndWithoutFlagIsRefused()
        Dim guest As Browser = shop.NewBrowser()
        ' A page under admin/ without a sign-in sends a guest to admin_login.aspx.
        guest.Get("admin/admin_config.aspx")
        Assert.Contains("admin/admin_login.aspx", guest.LastUrl)

        ' An administrator whose only flag is "news", which is not enough for the config page.
        shop.Exec("insert into Admin(username, password, flag) values(?, ?, ?)", "newsonly", "pw", "news")
        Dim limited As Browser = shop.NewBrowser()
        limited.AdminSignIn("newsonly", "pw")
        Dim body As String = limited.Get("admin/admin_config.aspx")
        Assert.Contains("您沒有操作這項功能的權限!!", body)
        ' The refusal replaces the settings form, so its Sitename field is missing.
        Assert.DoesNotContain("name=""Sitename""", body)
    End Sub

    <Fact>
    Public Sub SettingSavedShowsOnStorefront()
        Dim admin As Browser = shop.NewAdmin()
        ' Only Sitename is checked afterwards, both in the config table and on main.aspx.
        Dim body As String = admin.Post("admin/admin_config.aspx", "Sitename", "測試商店名", "iSitename", "我的網路商店", "send", "儲存")
        Assert.Contains("更新成功!!", body)
        Assert.Equal("測試商店名", shop.Scalar("select config_value from config where config_variable='Sitename'"))
        Assert.Contains("測試商店名", shop.NewBrowser().Get("main.aspx"))
    End Sub

    <Fact>
    Public Sub CustomHomeShownAtDefaultOnceTurnedOn()
        Dim admin As Browser = shop.NewAdmin()
        ' "on" is what a ticked checkbox posts.
        admin.Post("admin/admin_portal.aspx", "UsedCustomHome", "on", "PostForm_PostBodyRichText", "<p>自訂首頁內容</p>", "send", "儲存")
        Dim visitor As Browser = shop.NewBrowser()
        Assert.Contains("<p>自訂首頁內容</p>", visitor.Get("default.aspx"))
        ' With the custom home on, default.aspx sends the visitor to portal.aspx, which shows the
        ' saved HTML.
        Assert.EndsWith("portal.aspx", visitor.LastUrl)
    End Sub

    <Fact>
    Public Sub ContentPageSavedShowsOnPage()
        Dim admin As Browser = shop.NewAdmin()
        ' The admin side names the page "page3" while the storefront asks for page=3.
        admin.Post("admin/admin_about_us_page.aspx?page=page3", "PageName", "退換貨說明", "PostForm_PostBodyRichText", "<p>七天內可退貨</p>", "btnUpdate", "儲存")
        Dim body As String = shop.NewBrowser().Get("page.aspx?page=3")
        Assert.Contains("退換貨說明", body)
        Assert.Contains("<p>七天內可退貨</p>", body)
    End Sub

    <Fact>
    Public Sub AdministratorAddedRenamedGivenFlagsAndDeleted()
        Dim admin As Browser = shop.NewAdmin()
        Assert.Contains("mgr1", admin.Post("admin/admin_manager.aspx", "username", "mgr1", "password", "pw1", "btnAdd", "新增"))
        ' The rename also sets a new password, and the later sign-in uses both mgr2 and pw2.
        admin.Post("admin/admin_manager_detail.aspx?username=mgr1", "username", "mgr2", "password", "pw2", "btnUpdate", "修改")
        ' Flag "config" opens the settings page but not the administrator page, as the two gets
        ' below check.
        Assert.Contains("修改成功!!", admin.Post("admin/admin_manager_power.aspx", "username", "mgr2", "flag", "config", "btnUpdatePower", "儲存"))

        Dim mgr As Browser = shop.NewBrowser()
        mgr.AdminSignIn("mgr2", "pw2")
        Assert.Contains("name=""Sitename""", mgr.Get("admin/admin_config.aspx"))
        Assert.Contains("您沒有操作這項功能的權限!!", mgr.Get("admin/admin_manager.aspx"))

        Assert.DoesNotContain("mgr2", admin.Post("admin/admin_manager.aspx", "username", "mgr2", "btnDelete", "刪除"))
        ' Neither name may remain, which also shows the rename changed the row instead of adding
        ' one.
        Assert.Equal(0L, shop.Scalar("select count(*) from Admin where username in ('mgr1', 'mgr2')"))
    End Sub

    <Fact>
    Public Sub ClearAllEmptiesOnlyTheChosenTable()
        shop.Exec("insert into news(NewsTitle) values(?)", "要清除的消息")
        shop.Exec("insert into faq(Query, Answer) values(?, ?)", "留下的問題", "答")
        Dim admin As Browser = shop.NewAdmin()
        ' del picks the table; only news is emptied and the faq row must stay.
        Assert.Contains("清除完成!!", admin.Get("admin/admin_clearall.aspx?del=news"))
        Assert.Equal(0L, shop.Scalar("select count(*) from news"))
        Assert.Equal(1L, shop.Scalar("select count(*) from faq where Query='留下的問題'"))
    End Sub

    <Fact>
    Public Sub RegistrationRefusedByLicenceServiceWithItsReason()
        Dim admin As Browser = shop.NewAdmin()
        Dim form As String = admin.Get("admin/admin_reg.aspx")
        ' The hidden fields from the GET go back with the post, so the page receives its own view
        ' state on the postback.
        Dim body As String = admin.Post("admin/admin_reg.aspx", Browser.HiddenFields(form).Concat({
            "txSN1", "AAAAA", "txSN2", "BBBBB", "txSN3", "CCCCC", "txSN4", "DDDDD", "txSN5", "EEEEE",
            "txSiteUrl", "127.0.0.1", "txEmail", "owner@example.com", "btnReg", "線上註冊"}).ToArray())
        ' The licence service's refusal reason is shown in the message span and contains 拒絕.
        Assert.Matches("<span id=""message""[^>]*>[^<]*拒絕[^<]*</span>", body)
        ' A refused registration must not store the serial.
        Assert.Equal("", shop.Scalar("select config_value from config where config_variable='SerialNo'"))
    End Sub

    <Fact>
    Public Sub HashRefreshAtStartKeepsUrlHashWhenTheServiceFaults()
        ' A serial is set so that start-up has something to refresh the hash with.
        shop.Exec("update config set config_value=? where config_variable='SerialNo'", "AAAAA-BBBBB-CCCCC-DDDDD-EEEEE")
        shop.Exec("update config set config_value=? where config_variable='UrlHash'", "kept")
        Dim log As String = Path.Combine(Path.GetDirectoryName(shop.WebRoot), "run", "licence.log")
        ' POSTs the licence service has logged so far.
        Dim calls As Integer = Regex.Matches(File.ReadAllText(log), "POST").Count
        ' Touching web.config's write time makes the application restart, and the two-second sleep
        ' gives it time to notice before the next request.
        File.SetLastWriteTimeUtc(Path.Combine(shop.WebRoot, "web.config"), DateTime.UtcNow)
        Threading.Thread.Sleep(2000)
        shop.NewBrowser().Get("main.aspx")
        ' Exactly one more POST, the refresh made at start.
        Assert.Equal(calls + 1, Regex.Matches(File.ReadAllText(log), "POST").Count)
        ' The stored UrlHash must survive the failed refresh.
        Assert.Equal("kept", shop.Scalar("select config_value from config where config_variable='UrlHash'"))
        ' Clears both values so the other tests in this class see no serial.
        shop.Exec("update config set config_value='' where config_variable in ('SerialNo', 'UrlHash')")
    End Sub
End Class
