''' <summary>
''' Checks the verification image a visitor loads before signing in or posting, and checks that the
''' code read back from it is the one the session expects. Also checks the page that tells whether a
''' user id is free.
''' </summary>
Public Class VerifyCodeTests
    Implements IClassFixture(Of Shop)

    Private ReadOnly shop As Shop

    Public Sub New(ByVal shop As Shop)
        Me.shop = shop
    End Sub

    <Fact>
    Public Sub VerifyCodeIsA40x10BitmapOfFourReadableGlyphs()
        Dim browser As Browser = shop.NewBrowser()
        Dim bmp() As Byte = browser.Bytes("verifycode.aspx")
        Assert.Equal("BM", Encoding.ASCII.GetString(bmp, 0, 2))
        Assert.Equal(40, BitConverter.ToInt32(bmp, 18))
        Assert.Equal(10, BitConverter.ToInt32(bmp, 22))
        ' The size is 54 bytes of headers plus 3 bytes for each pixel; a 40-pixel row is 120
        ' bytes, already a multiple of 4, so no padding is added.
        Assert.Equal(54 + 40 * 10 * 3, bmp.Length)
        Dim code As String = browser.ReadVerifyCode()
        Assert.Matches("^[0-9A-Z]{4}$", code)
        ' The code read is the one the session holds: sign-in gets past it to the missing password.
        browser.Post("UserLogin.aspx", "userid", "", "password", "", "verifycode", code, "UserLogin", "True")
        Assert.Contains("error=004", browser.LastUrl)
    End Sub

    <Fact>
    Public Sub RegDetectNameSaysWhetherAnIdIsTaken()
        shop.Exec("insert into UserMain(UserId, UserPassword, UserName) values(?, ?, ?)", "taken01", "pw", "王大明")
        Dim browser As Browser = shop.NewBrowser()
        Assert.Contains("已經有人使用", browser.Get("reg_detectname.aspx?UserId=taken01"))
        Assert.Contains("暫無人使用", browser.Get("reg_detectname.aspx?UserId=free01"))
        Assert.Contains("請您填寫帳號", browser.Get("reg_detectname.aspx"))
    End Sub
End Class
