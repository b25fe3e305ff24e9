''' <summary>Member sign-in, error.aspx, member.aspx, forgot.aspx and the messages through a started shop.</summary>
Public Class MemberTests
    Implements IClassFixture(Of Shop)

    Private ReadOnly shop As Shop

    Public Sub New(ByVal shop As Shop)
        Me.shop = shop
    End Sub

    ''' <summary>
    ''' Inserts the member directly, with the display name '會員'.
    ''' </summary>
    Private Sub AddMember(ByVal userid As String, ByVal password As String, ByVal mail As String)
        shop.Exec("insert into UserMain(UserId, UserPassword, UserName, UserMail) values(?, ?, '會員', ?)", userid, password, mail)
    End Sub

    <Fact>
    Public Sub SignInNeedsTheCodeAndThePasswordAndErrorPageSaysWhichFailed()
        AddMember("mem01", "pw01", "mem01@example.com")
        Dim b As Browser = shop.NewBrowser()
        ' Appending "X" makes the code wrong while the password is right, so only the code can
        ' fail: error=010.
        Dim page As String = b.Post("UserLogin.aspx", "userid", "mem01", "password", "pw01", "verifycode", b.ReadVerifyCode() & "X", "UserLogin", "True")
        Assert.Contains("error=010", b.LastUrl)
        Assert.Contains("驗證碼錯誤", page)

        ' SignIn reads a fresh code, so here only the password fails: error=004.
        page = b.SignIn("mem01", "wrong")
        Assert.Contains("error=004", b.LastUrl)
        Assert.Contains("帳號或密碼錯誤", page)

        ' A session that never loaded a code has none to match an empty field, and a code is good for one try.
        Dim fresh As Browser = shop.NewBrowser()
        fresh.Post("UserLogin.aspx", "userid", "mem01", "password", "pw01", "verifycode", "", "UserLogin", "True")
        Assert.Contains("error=010", fresh.LastUrl)
        Dim code As String = fresh.ReadVerifyCode()
        fresh.Post("UserLogin.aspx", "userid", "mem01", "password", "wrong", "verifycode", code, "UserLogin", "True")
        ' The password is right, so error=010 comes from reusing the code.
        fresh.Post("UserLogin.aspx", "userid", "mem01", "password", "pw01", "verifycode", code, "UserLogin", "True")
        Assert.Contains("error=010", fresh.LastUrl)

        ' A successful sign-in follows ReturnUrl, and the member page links to mymsg_hand.aspx.
        page = b.Post("UserLogin.aspx", "userid", "mem01", "password", "pw01", "verifycode", b.ReadVerifyCode(), "UserLogin", "True", "ReturnUrl", "member.aspx")
        Assert.EndsWith("member.aspx", b.LastUrl)
        Assert.Contains("mymsg_hand.aspx", page)
        ' The sign-in records the caller's address, loopback here, and sets LastLogin.
        Assert.Equal("127.0.0.1", shop.Scalar("select IP from UserMain where UserId='mem01'"))
        Assert.NotEqual(DBNull.Value, shop.Scalar("select LastLogin from UserMain where UserId='mem01'"))

        ' The logout is a GET with userlogout=logout; after it the messages page sends the visitor
        ' back to member.aspx.
        b.Get("UserLogin.aspx?userlogout=logout")
        b.Get("mymsg_hand.aspx")
        Assert.EndsWith("member.aspx", b.LastUrl)
    End Sub

    <Fact>
    Public Sub GuestOnMessagesLandsOnMemberSignIn()
        Dim b As Browser = shop.NewBrowser()
        Dim page As String = b.Get("mymsg_hand.aspx")
        Assert.EndsWith("member.aspx", b.LastUrl)
        ' The sign-in form there carries member.aspx as its return address.
        Assert.Contains("name=""ReturnUrl"" value=""member.aspx""", page)
    End Sub

    <Fact>
    Public Sub ForgotMailsThePasswordOfAKnownMailOnly()
        AddMember("mem02", "secret-02", "mem02@example.com")
        Dim b As Browser = shop.NewBrowser()
        b.Post("forgot.aspx", "email", "mem02@example.com")
        b.Post("forgot.aspx", "email", "nobody@example.com")
        ' Only the known address gets a mail holding its password; the unknown one gets none.
        Assert.Equal(1, shop.Mails().Where(Function(m) m.Contains("secret-02")).Count())
        Assert.Equal(0, shop.Mails().Where(Function(m) m.Contains("nobody@example.com")).Count())
    End Sub

    <Fact>
    Public Sub MessagesAreListedMarkedOnceAndDeleted()
        AddMember("mem03", "pw03", "mem03@example.com")
        ' One message for this member, one to ALL, and one for another member that must never
        ' show.
        shop.Exec("insert into hand(name, neirong, fname) values('mem03', '出貨通知03', '客服'), ('ALL', '全站公告03', '客服'), ('mem99', '別人的訊息03', '客服')")
        Dim own As String = shop.Scalar("select id from hand where neirong='出貨通知03'").ToString()
        Dim all As String = shop.Scalar("select id from hand where neirong='全站公告03'").ToString()
        Dim b As Browser = shop.NewBrowser()
        b.SignIn("mem03", "pw03")

        Dim page As String = b.Get("mymsg_hand.aspx")
        ' Only the member's own message counts as new; the ALL message is listed but not counted.
        Assert.Contains("您有 1 則新訊息", page)
        Assert.Contains("new!!</font> 出貨通知03", page)
        Assert.Contains("全站公告03", page)
        Assert.DoesNotContain("別人的訊息03", page)

        ' By the next listing the own message no longer carries the new!! mark.
        page = b.Get("my_msg.aspx")
        Assert.Contains("出貨通知03", page)
        Assert.DoesNotContain("new!!</font> 出貨通知03", page)

        ' delid removes the member's own message; the same call on the ALL message leaves it in
        ' place.
        page = b.Get("mymsg_hand.aspx?delid=" & own)
        Assert.DoesNotContain("出貨通知03", page)
        Assert.Contains("全站公告03", b.Get("mymsg_hand.aspx?delid=" & all))
    End Sub
End Class
