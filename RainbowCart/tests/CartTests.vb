''' <summary>The cart (addorder, ShoppingCart) and the checkout (payment, reg_check) through a started shop.</summary>
Public Class CartTests
    Implements IClassFixture(Of Shop)

    ''' <summary>
    ''' Shared by every test in the class, so product ids differ between tests.
    ''' </summary>
    Private ReadOnly shop As Shop

    Public Sub New(ByVal shop As Shop)
        Me.shop = shop
    End Sub

    ''' <summary>
    ''' Each product gets model '標準' and is online.
    ''' </summary>
    Private Sub AddProduct(ByVal id As String, ByVal name As String, ByVal price As Integer)
        shop.Exec("insert into ProdMain(ProdId, ProdName, Model, PriceList, Online) values(?, ?, '標準', ?, 1)", id, name, price)
    End Sub

    <Fact>
    Public Sub CartAddsChangesRemovesAndAppliesTheGradeDiscount()
        AddProduct("CT1", "茶壺", 100)
        AddProduct("CT2", "茶杯", 250)
        shop.Exec("insert into Kou(UserType, UserKou) values('金卡會員', 8)")
        shop.Exec("insert into UserMain(UserId, UserPassword, UserName, UserType) values('cart01', 'pw', '林購物', '金卡會員')")
        Dim b As Browser = shop.NewBrowser()
        b.SignIn("cart01", "pw")

        ' A comma-separated ProdId adds both products and redirects to the cart, where each
        ' quantity field is named Q_ plus the id.
        Dim page As String = b.Get("addorder.aspx?ProdId=CT1,CT2")
        Assert.EndsWith("ShoppingCart.aspx", b.LastUrl)
        Assert.Contains("name=""Q_CT1""", page)
        Assert.Contains("name=""Q_CT2""", page)

        ' ProductList repeats once per item. Totals: 3 × 100 + 1 × 250 = 550, and grade 8 gives
        ' 550 × 8 / 10 = 440.
        page = b.Post("ShoppingCart.aspx", "ProductList", "CT1", "ProductList", "CT2", "Q_CT1", "3", "Q_CT2", "1")
        Assert.Contains("name=""Q_CT1"" value=""3""", page)
        Assert.Contains("合計</td><td align=""right"">550<", page)
        Assert.Contains("會員折扣：8.00　折扣後金額</td><td align=""right"">440<", page)

        ' Del removes CT2, leaving 3 × 100 = 300, and 300 × 8 / 10 = 240 after the discount.
        page = b.Post("ShoppingCart.aspx", "ProductList", "CT1", "ProductList", "CT2", "Q_CT1", "3", "Q_CT2", "1", "Del", "CT2")
        Assert.DoesNotContain("name=""Q_CT2""", page)
        Assert.Contains("合計</td><td align=""right"">300<", page)
        Assert.Contains("折扣後金額</td><td align=""right"">240<", page)
        ' An emptied quantity field keeps the quantity; only a return address on this site is followed.
        Assert.Contains("name=""Q_CT1"" value=""3""", b.Post("ShoppingCart.aspx", "ProductList", "CT1", "Q_CT1", ""))
        b.Post("ShoppingCart.aspx", "ReturnUrl", "http://127.0.0.2:9/")
        Assert.EndsWith("ShoppingCart.aspx", b.LastUrl)
        ' A relative address is followed.
        b.Post("ShoppingCart.aspx", "ReturnUrl", "newgoods.aspx")
        Assert.EndsWith("newgoods.aspx", b.LastUrl)

        ' The payment button moves on to payment.aspx.
        b.Post("ShoppingCart.aspx", "ProductList", "CT1", "payment", "結帳櫃台")
        Assert.EndsWith("payment.aspx", b.LastUrl)

        ' Removing the middle one keeps the others, also an id that stands inside another's.
        AddProduct("APEN01", "鋼筆", 500)
        AddProduct("INK02", "墨水", 80)
        AddProduct("PEN01", "原子筆", 20)
        ' A new Browser starts an empty cart in a session of its own, not signed in.
        Dim c As Browser = shop.NewBrowser()
        c.Get("addorder.aspx?ProdId=APEN01,INK02,PEN01")
        page = c.Post("ShoppingCart.aspx", "ProductList", "APEN01", "ProductList", "INK02", "ProductList", "PEN01", "Del", "INK02")
        Assert.Contains("name=""Q_APEN01""", page)
        Assert.Contains("name=""Q_PEN01""", page)
        Assert.DoesNotContain("name=""Q_INK02""", page)
    End Sub

    <Fact>
    Public Sub CheckoutWritesTheOrderAndMailsTheNoticeToBuyerAndShop()
        AddProduct("CK1", "鐵觀音", 1200)
        AddProduct("CK2", "烏龍茶", 300)
        shop.Exec("insert into Paydefault(paytype) values('ATM轉帳')")
        shop.Exec("insert into Carriage(CarriageType, CarriageCost) values('郵寄', 100)")
        Dim payId As String = shop.Scalar("select ID from Paydefault where paytype='ATM轉帳'").ToString()
        ' Both ids are read back because reg_check takes ids, not names.
        Dim carriageId As String = shop.Scalar("select Num from Carriage where CarriageType='郵寄'").ToString()
        Dim b As Browser = shop.NewBrowser()
        b.Get("addorder.aspx?ProdId=CK1,CK2")
        ' A quantity typed and sent with 結帳櫃台, without 重新計算 first, is kept.
        Dim page As String = b.Post("ShoppingCart.aspx", "ProductList", "CK1", "ProductList", "CK2", "Q_CK1", "1", "Q_CK2", "3", "payment", "結帳櫃台")
        Assert.EndsWith("payment.aspx", b.LastUrl)
        ' The quantity 3 sent with the checkout button appears on the payment page.
        Assert.Contains("<td align=""right"">3</td>", page)
        Assert.Contains("ATM轉帳", page)
        Assert.Contains("郵寄", page)
        ' A quantity that is not a number leaves the previous 3 in place.
        Assert.Contains("<td align=""right"">3</td>", b.Post("payment.aspx", "Q_CK2", "abc"))

        Dim fields() As String = {"Paydefault", payId, "CarriageType", carriageId, "UserName", "張買家", "Sex", "1",
                                  "UserMail", "buyer-ck@example.com", "RecUserName", "張收貨", "RecAddress", "高雄市"}
        ' Without ProductList, reg_check only shows the confirmation: 1 × 1200 + 3 × 300 + 100
        ' carriage = 2,200, and no order row yet.
        page = b.Post("reg_check.aspx", fields)
        Assert.Contains("ATM轉帳", page)
        Assert.Contains("訂單總額</td><td align=""right"">2,200<", page)
        Assert.Equal(0L, shop.Scalar("select count(*) from OrderList where UserMail='buyer-ck@example.com'"))

        ' The confirmation's hidden ProductList is sent back with the same fields; this second
        ' post is the one that writes the order.
        Dim productList As String = Regex.Match(page, "name=""ProductList"" value=""([^""]*)""").Groups(1).Value
        b.Post("reg_check.aspx", fields.Concat({"ProductList", productList}).ToArray())

        Dim orderNum As String = shop.Scalar("select OrderNum from OrderList where UserMail='buyer-ck@example.com'").ToString()
        Assert.Equal(2200D, Convert.ToDecimal(shop.Scalar("select OrderSum from OrderList where OrderNum=?", orderNum)))
        Assert.Equal(2L, shop.Scalar("select count(*) from OrderDetail where OrderNum=?", orderNum))
        ' ProdUnit holds the quantity, so CK2's row must carry 3.
        Assert.Equal(3L, shop.Scalar("select ProdUnit from OrderDetail where OrderNum=? and ProdId='CK2'", orderNum))
        ' Both notices link to the shop's own address, port included.
        Assert.Equal(2, shop.Mails().Where(Function(m) m.Contains(orderNum) AndAlso m.Contains(shop.BaseUrl & "my_msg.aspx")).Count())
        ' After the order is written the cart is empty.
        Assert.Contains("購物車內沒有商品", b.Get("ShoppingCart.aspx"))
    End Sub
End Class
