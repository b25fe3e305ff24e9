''' <summary>The admin pages of categories, products, pictures, orders, payment and carriage types.</summary>
Public Class AdminCatalogTests
    Implements IClassFixture(Of Shop)

    ''' <summary>
    ''' One Shop instance is shared by every test in this class, so rows one test adds stay for the
    ''' next. The tests use distinct ProdIds and names, and the limit test removes its filler rows.
    ''' </summary>
    Private ReadOnly shop As Shop

    Public Sub New(ByVal shop As Shop)
        Me.shop = shop
    End Sub

    <Fact>
    Public Sub CategoryTreeIsBuiltRenamedAndTrimmed()
        Dim b As Browser = shop.NewAdmin()
        ' Builds top-level classes 71 and 72 and the sub-category 鋼筆 under 71, then renames 71 to
        ' 文具用品.
        b.Post("admin/admin_prod2_add.aspx", "LarSeq", "71", "LarCode", "文具", "send", "新增")
        b.Post("admin/admin_prod2_add.aspx", "LarSeq", "72", "LarCode", "書籍", "send", "新增")
        b.Post("admin/admin_prod3_add.aspx?LarSeq=71&LarCode=" & Uri.EscapeDataString("文具"), "MinCode", "鋼筆", "send", "新增")
        b.Post("admin/admin_prod2_edit.aspx?LarSeq=71&LarCode=" & Uri.EscapeDataString("文具"), "iLarSeq", "71", "iLarCode", "文具用品", "send", "修改")
        ' The test expects class 71 to hold a row whose MidCode is 未命名 and renames that row to 原子筆
        ' through its ClassId.
        Dim placeholder As String = shop.Scalar("select ClassId from ProdClass where LarSeq=71 and MidCode='未命名'").ToString()
        b.Post("admin/admin_prod3_edit.aspx?ClassId=" & placeholder, "iMidSeq", "1", "iMidCode", "原子筆", "send", "修改")
        Dim tree As String = b.Get("admin/admin_prod.aspx")
        Assert.Contains("71. 文具用品", tree)
        Assert.Contains("原子筆", tree)
        Assert.Contains("鋼筆", tree)
        Assert.Contains("72. 書籍", tree)
        Dim pen As String = shop.Scalar("select ClassId from ProdClass where MidCode='鋼筆'").ToString()
        ' Deleting one sub-category by ClassId and then class 72 by LarSeq must leave the renamed
        ' 原子筆 in place.
        b.Get("admin/admin_prod.aspx?DelMid=" & pen)
        tree = b.Get("admin/admin_prod.aspx?DelLar=72")
        Assert.DoesNotContain("鋼筆", tree)
        Assert.DoesNotContain("書籍", tree)
        Assert.Contains("原子筆", tree)
    End Sub

    ''' <summary>
    ''' Flat name/value pairs as the product form posts them. Index 9 is the iPriceList value, and
    ''' ProdId is always PM01, so a later post with the same pairs updates that product.
    ''' </summary>
    Private Function ProductFields(ByVal name As String, ByVal online As String) As String()
        Return {"ProdId", "PM01", "ProdName", name, "Model", "M1", "iPriceOrigin", "500", "iPriceList", "400",
                "LarCode", "文具", "Midcode", "鋼筆", "Quantity", "5", "ProdDisc", "好寫", "ImgPrev", "pic/none.gif",
                "ImgFull", "pic/none_D.gif", "FileOther", "0", "Remark", "0", "tejia", "0", "Marquee", "0",
                "Online", online, "PostForm_PostBodyRichText", "<b>規格</b>"}
    End Function

    <Fact>
    Public Sub ProductIsAddedEditedFoundTakenOfflineAndDeleted()
        Dim b As Browser = shop.NewAdmin()
        ' A price that is no number is refused, and the page says so.
        Dim noPrice() As String = ProductFields("萬年鋼筆", "1")
        ' With an empty list price, the save fails and is rolled back, and the page shows the
        ' error text written by ModifyProd.
        noPrice(9) = ""
        Assert.Contains("操作商品列表發生錯誤", b.Post("admin/admin_prod_manage_add.aspx", noPrice.Concat({"btnAdd", "新增"}).ToArray()))
        b.Post("admin/admin_prod_manage_add.aspx", ProductFields("萬年鋼筆", "1").Concat({"btnAdd", "新增"}).ToArray())
        Dim num As String = shop.Scalar("select ProdNum from ProdMain where ProdId='PM01'").ToString()
        ' newgoods.aspx lists the product because it was posted with Online 1.
        Assert.Contains("萬年鋼筆", b.Get("newgoods.aspx"))

        ' The same ProdId with a new name takes the update path. The returned form is bound after
        ' the save, so it already shows the new name and the rich-text content.
        Dim form As String = b.Post("admin/admin_prod_manage_add.aspx?id=" & num, ProductFields("萬年鋼筆二代", "1").Concat({"btnUpdate", "修改"}).ToArray())
        Assert.Contains("value=""萬年鋼筆二代""", form)
        Assert.Contains("<b>規格</b></textarea>", form)
        Assert.Equal(400D, Convert.ToDecimal(shop.Scalar("select PriceList from ProdMain where ProdNum=?", num)))

        ' online 1 with the keyword 二代 finds the product, while a keyword with no match shows the
        ' no-records text.
        Assert.Contains("萬年鋼筆二代", b.Post("admin/admin_prod_manage.aspx", "online", "1", "Keyword", "二代", "btnSearch", "搜尋"))
        Assert.Contains("沒有符合的商品", b.Post("admin/admin_prod_manage.aspx", "online", "", "Keyword", "不存在", "btnSearch", "搜尋"))

        ' Taking the ticked id offline removes it from the storefront list, and the delete that
        ' follows removes the row itself.
        b.Post("admin/admin_prod_manage.aspx", "id", num, "btnOffline", "下架")
        Assert.DoesNotContain("萬年鋼筆", b.Get("newgoods.aspx"))

        b.Post("admin/admin_prod_manage.aspx", "id", num, "btnDelete", "刪除")
        Assert.Equal(0L, shop.Scalar("select count(*) from ProdMain where ProdId='PM01'"))
    End Sub

    <Fact>
    Public Sub ProductFormRefusesOnceMoreThanTenProductsExistUnregistered()
        ' Tops ProdMain up to exactly 11 rows, one more than the unregistered limit. If 11 or more
        ' rows already exist, the loop runs zero times.
        Dim missing As Long = 11 - CLng(shop.Scalar("select count(*) from ProdMain"))
        For i As Integer = 1 To CInt(missing)
            shop.Exec("insert into ProdMain(ProdId, ProdName, Online) values(?, '填充', 0)", "FILL" & i)
        Next
        Try
            Dim b As Browser = shop.NewAdmin()
            Dim page As String = b.Post("admin/admin_prod_manage_add.aspx", ProductFields("多出的", "1").Concat({"btnAdd", "新增"}).ToArray())
            ' This assumes the shop under test is not registered, and the refused post must insert
            ' nothing.
            Assert.Contains("您尚未註冊啟動，只能新增 10項產品。", page)
            Assert.Equal(0L, shop.Scalar("select count(*) from ProdMain where ProdName='多出的'"))
        Finally
            ' Filler rows are removed even when an assert fails, so later tests see the earlier
            ' count.
            shop.Exec("delete from ProdMain where ProdName='填充'")
        End Try
    End Sub

    <Fact>
    Public Sub PictureIsUploadedAndAWrongTypeRefused()
        Dim b As Browser = shop.NewAdmin()
        Dim url As String = "admin/admin_upload.aspx?uppath=prev&ProdId=UP01&frmname=ImgPrev"
        Dim gif() As Byte = Convert.FromBase64String("R0lGODlhAQABAIAAAP///wAAACH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==")

        ' The upload form's hidden fields are read from a GET of the same url and posted back
        ' together with the file.
        Dim page As String = b.PostFile(url, "file1", "photo.gif", gif, Browser.HiddenFields(b.Get(url)).Concat({"btnUpload", "上傳"}).ToArray())
        ' The file takes its name from ProdId and the uploaded extension and lands under pic/prev.
        ' The page writes that path into the ImgPrev field of the product form.
        Assert.Contains("<IMG SRC=../pic/prev/UP01.gif>", page)
        Assert.Contains("prodtable[""ImgPrev""].value =""pic/prev/UP01.gif""", page)
        Assert.Equal(gif, File.ReadAllBytes(Path.Combine(shop.WebRoot, "pic", "prev", "UP01.gif")))

        ' The same bytes under a .txt name are refused by extension alone, and no file is written.
        page = b.PostFile(url, "file1", "notes.txt", gif, Browser.HiddenFields(b.Get(url)).Concat({"btnUpload", "上傳"}).ToArray())
        Assert.Contains("請確認上傳的圖片類型為 jpg 或者 gif", page)
        Assert.False(File.Exists(Path.Combine(shop.WebRoot, "pic", "prev", "UP01.txt")))
    End Sub


    <Fact>
    Public Sub StorefrontOrderIsListedFoundChangedAndReadOnlyAt99()
        ' Sets up one product, a pay type, a carriage type, a member type whose UserKou is 8 and a
        ' member of that type, so the order totals below carry a discount.
        shop.Exec("insert into ProdMain(ProdId, ProdName, Model, PriceList, Quantity, Online) values('OD1', '檯燈', 'L', 1000, 9, 1)")
        shop.Exec("insert into Paydefault(paytype) values('貨到付款')")
        shop.Exec("insert into Carriage(CarriageType, CarriageCost) values('宅配', 100)")
        shop.Exec("insert into Kou(UserType, UserKou) values('銀卡會員', 8)")
        shop.Exec("insert into UserMain(UserId, UserPassword, UserName, UserType) values('order01', 'pw', '陳訂購', '銀卡會員')")
        Dim buyer As Browser = shop.NewBrowser()
        buyer.SignIn("order01", "pw")
        buyer.Get("addorder.aspx?ProdId=OD1")
        Dim fields() As String = {"Paydefault", shop.Scalar("select ID from Paydefault where paytype='貨到付款'").ToString(),
                                  "CarriageType", shop.Scalar("select Num from Carriage where CarriageType='宅配'").ToString(),
                                  "UserName", "陳訂購", "Sex", "1", "UserMail", "order01@example.com", "RecUserName", "陳收貨", "RecAddress", "台中市"}
        ' The first checkout post answers with a confirm form. Its hidden ProductList is copied
        ' into the second post, which places the order.
        Dim productList As String = Regex.Match(buyer.Post("reg_check.aspx", fields), "name=""ProductList"" value=""([^""]*)""").Groups(1).Value
        buyer.Post("reg_check.aspx", fields.Concat({"ProductList", productList}).ToArray())
        Dim orderNum As String = shop.Scalar("select OrderNum from OrderList where UserId='order01'").ToString()

        Dim b As Browser = shop.NewAdmin()
        Assert.Contains(orderNum, b.Get("admin/admin_order.aspx"))
        ' A second order makes the search prove that it filters rather than lists every order.
        shop.Exec("insert into OrderList(OrderNum) values('OD-OTHER')")
        Assert.Contains(orderNum, b.Post("admin/admin_order.aspx", "OrderNum", orderNum, "Status", "1", "btnSearch", "搜尋"))
        ' A page link keeps the search, in the count too.
        Assert.Contains("共 1 筆", b.Get("admin/admin_order.aspx?iPage=1"))
        Assert.Contains("沒有符合的訂單", b.Post("admin/admin_order.aspx", "OrderNum", "no-such", "btnSearch", "搜尋"))

        Dim edit As String = "admin/admin_order_edit.aspx?OrderNum=" & orderNum
        Dim page As String = b.Get(edit)
        Assert.Contains("<option value=""1"" selected >新訂單", page)
        Assert.Contains("合計</td><td align=""right"">1,000<", page)
        Assert.Contains("折扣</td><td align=""right"">8.00<", page)
        ' With UserKou 8, the 1,000 total shows a discount of 8.00 and 800 after it.
        Assert.Contains("折扣後金額</td><td align=""right"">800<", page)

        page = b.Post(edit, "RecUserName", "林收貨", "Memo", "已聯絡", "Status", "3", "send", "送出")
        Assert.Contains("<option value=""3"" selected >已出貨", page)
        ' The fields are joined with || in SQL, so one Scalar call checks all three saved values.
        Assert.Equal("林收貨|已聯絡|3", shop.Scalar("select RecUserName || '|' || Memo || '|' || Status from OrderList where OrderNum=?", orderNum))

        ' Status 99 locks the order: the fields turn read-only, a completed note appears and the
        ' send button is gone.
        page = b.Post(edit, "Status", "99", "send", "送出")
        Assert.Contains("value=""林收貨"" Readonly", page)
        Assert.Contains("此訂單已交易完成", page)
        Assert.DoesNotContain("name=""send""", page)
    End Sub

    <Fact>
    Public Sub PayAndCarriageTypesAreAddedChangedDeletedAndOfferedAtCheckout()
        shop.Exec("insert into ProdMain(ProdId, ProdName, PriceList, Quantity, Online) values('PT1', '筆記本', 50, 9, 1)")
        Dim b As Browser = shop.NewAdmin()
        ' Pay and carriage types are added and then renamed through their list pages, and each
        ' reply already shows the new name.
        b.Post("admin/admin_paytype_add.aspx", "paytype", "郵局劃撥", "paymentmessage", "帳號 123", "btnAdd", "新增")
        b.Post("admin/admin_trans_add.aspx", "CarriageType", "超商取貨", "CarriageCost", "60", "btnAdd", "新增")
        Dim payId As String = shop.Scalar("select ID from Paydefault where paytype='郵局劃撥'").ToString()
        Dim transId As String = shop.Scalar("select Num from Carriage where CarriageType='超商取貨'").ToString()

        Assert.Contains("value=""郵局劃撥二""", b.Post("admin/admin_paytype.aspx", "ID", payId, "paytype", "郵局劃撥二", "paymentmessage", "帳號 456", "btnUpdate", "更新"))
        Assert.Contains("value=""超商取貨二""", b.Post("admin/admin_trans.aspx", "ID", transId, "CarriageType", "超商取貨二", "CarriageCost", "70", "btnUpdate", "更新"))

        ' The admin browser also shops here. With an item in its cart, checkout must offer the
        ' renamed types, with the carriage showing its cost of 70.
        b.Get("addorder.aspx?ProdId=PT1")
        Dim checkout As String = b.Get("payment.aspx")
        Assert.Contains("郵局劃撥二", checkout)
        Assert.Contains("超商取貨二（運費 70）", checkout)

        ' After deletion, neither the list pages nor checkout offer them.
        Assert.DoesNotContain("郵局劃撥二", b.Post("admin/admin_paytype.aspx", "ID", payId, "btnDelete", "刪除"))
        Assert.DoesNotContain("超商取貨二", b.Post("admin/admin_trans.aspx", "ID", transId, "btnDelete", "刪除"))
        checkout = b.Get("payment.aspx")
        Assert.DoesNotContain("郵局劃撥二", checkout)
        Assert.DoesNotContain("超商取貨二", checkout)
    End Sub
End Class
