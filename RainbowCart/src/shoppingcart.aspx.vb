''' <summary>
''' Shows the shopping cart: it remembers where the shopper came from, applies any removal request,
''' then lists the cart's products with quantities, subtotals and a discounted total through the
''' page template. The cart is kept in Session("ProductList") as a comma-separated string of quoted
''' product ids built by PutToShopBag, and ShoppingCart_Show places that string inside an SQL IN
''' list. ShoppingCart_Update must run before ShoppingCart_Show so that a removed item is already
''' gone from the query. Per-product quantities live in Session keys named "Q_" plus the product id.
''' After rendering, the page may redirect to payment or to a local return URL.
''' </summary>
Public Class shoppingcart
    Inherits RainbowCartBaseForm
	''' <summary>
	''' Cart string for this request: copied from Session in Page_Load, rebuilt by
	''' ShoppingCart_Update on a removal, and read by ShoppingCart_Show.
	''' </summary>
	Dim ProductList
	
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("ShoppingCart")
        Dim referer As String
        referer = Trim(Request.ServerVariables("HTTP_REFERER"))
        ' The referer is stored only when it is not the cart page itself, so reposting the cart to
        ' change quantities or remove items keeps the link back to the page the shopper came from.
        If InStr(LCase(referer), "shoppingcart.aspx") = 0 Then
            Session("Referer") = referer
        End If
        ' Read before ShoppingCart_Update, which may replace both this field and the Session
        ' value.
        ProductList = Session("ProductList")
        SetVar("Referer", Session("Referer"))

        LoadTemplate(sAppPath & "ShoppingCartDetail.htm", "ShoppingCartDetail")
        Dim SignMemo
        SignMemo = getConfig("SignMemo")
        If SignMemo <> "" Then
            SetVar("SignMemo", SignMemo)
            LoadTemplate(sAppPath & "ShoppingCartSignMemo.htm", "ShoppingCartSignMemo")
        End If
        ' Update comes first so a removal shows in the listing below.
        Call ShoppingCart_Update()
        Call ShoppingCart_Show()
        ' This redirect comes after ShoppingCart_Show, which has already stored each posted
        ' quantity in Session, so the payment page sees the new quantities.
        If Request("payment") = "結帳櫃台" Then
            Response.Redirect("payment.aspx")
        End If

        ' ReturnUrl is followed only when IsLocalUrl accepts it.
        If GetParam("ReturnUrl") <> "" AndAlso userlogin.IsLocalUrl(GetParam("ReturnUrl")) Then
            Response.Redirect(GetParam("ReturnUrl"))
        End If
    End Sub
    Sub ShoppingCart_Update()
        ' Rebuilds the cart from the posted ProductList field rather than from Session, and skips
        ' the entry equal to Del. For example, a posted list "1, 2, 3" with Del=2 becomes "'1',
        ' '3'".
        If Request("Del") <> "" Then
            '移除特定品項
            ProductList = ""
            Dim Arr
            Arr = Split(Request.Form("ProductList"), ",")
            Dim intProductList, i As Integer
            For i = 0 To UBound(Arr)
                Arr(i) = Trim(Arr(i))
                If (Arr(i) <> GetParam("Del")) Then
                    PutToShopBag(Arr(i), ProductList)
                End If
            Next
            Session("ProductList") = ProductList
        End If
    End Sub
    Sub ShoppingCart_Show()
        Dim sSQLCmd, rsData As System.Data.OleDb.OleDbDataReader
        Dim dLastModify, bBrowse, bNoRecords, Index, Total
        Dim CurrentPage, DropdownCurrentPage, lShowNewsPerPage, lCurrentPage
        Dim lCount, lPageCount
        Dim fldProdId, fldProdName, fldModel, fldPriceList, fldBrandName, fldOnSale, fldProdDesc, fldImageFileSmall
        Dim filed_rownum, requery_or_requeryrownum, filed_rownum_others
        Dim strSQL, filter_sortColumsSQL, filter_condition
        Dim MaxSum As String, MinSum As String, Sum1 As Object, Sum2 As Object, Sort As String
        Dim userDiscount, TransitParams, FormParams

        filter_sortColumsSQL = ""
        filter_condition = ""
        requery_or_requeryrownum = ""
        dLastModify = ""
        strSQL = ""
        bNoRecords = False
        lShowNewsPerPage = 6
        Index = 0
        TransitParams = ""
        FormParams = ""
        filter_condition = ""

        SetVar("TransitParams", "")
        SetVar("FormParams", "")
        filter_condition = ""

        requery_or_requeryrownum = ""
        If ProductList <> "" Then
            strSQL = "select * from ProdMain where ProdId in (" & ProductList & ") order by ProdId"
        Else
            ' An empty cart runs a query filtered on ProdId is null instead of an empty IN list,
            ' which would not be valid SQL, and then goes through the same no-rows path.
            strSQL = "select top 1 * from ProdMain where ProdId is null"
        End If
        strSQL = strSQL & filter_condition & requery_or_requeryrownum
        SetVar("FormTitle", dLastModify)
        rsData = ExecuteReader(strSQL)
        ' With no rows, the row block is cleared, the empty-cart block is rendered, and the method
        ' returns before the discount lookup.
        If Not rsData.HasRows Then
            rsData.Close()
            rsData = Nothing
            SetVar("DListShoppingCart", "")
            Parse("ShoppingCartNoRecords", False)
            Parse("FormShoppingCart", False)
            Exit Sub
        End If
        ' A discount of 10 means full price, because Sum2 multiplies by userDiscount/10. A value
        ' of 8 therefore charges 80%.
        userDiscount = GetUserDiscount(Session("estore_userid"))
        lShowNewsPerPage = 1000
        Index = 0
        Do While rsData.Read()
            Dim QFieldName, Quatity
            Dim SubSum, TotalSubSum, TotalDisSubSum
            Dim DispTotalSubSum, DispTotalDisSubSum
            Dim ShoppingCartIndex, ShoppingCartProdId, ShoppingCartProdName, ShoppingCartModel, ShoppingCartBrandName, ShoppingCartPriceList, ShoppingCartOnSale, ShoppingCartProdDesc, ShoppingCartImageFileSmall
            QFieldName = "Q_" & CStr(rsData("ProdId"))
            ' Quantity comes from the posted Q_ field, else from Session, else 1. Val turns
            ' non-numeric input into 0, so "abc" falls back to the stored value.
            Quatity = CInt(Val(Request(QFieldName)))
            If Quatity <= 0 Then
                Quatity = CInt(Session(QFieldName))
                If Quatity <= 0 Then
                    Quatity = 1
                End If
            End If
            Session(QFieldName) = Quatity
            ' Total accumulates across rows, and Sum1/Sum2 are recomputed on every row, so after
            ' the loop they cover the whole cart. For example, 100×2 plus 50×1 gives Total 250,
            ' and with a discount of 9 Sum2 is 225.
            Total = Total + CSng(rsData("PriceList")) * Quatity
            Sum1 = FormatNumber(Total, AppHelper.NumberDecimal)
            Sum2 = FormatNumber(Total * userDiscount / 10, AppHelper.NumberDecimal)

            ShoppingCartProdId = GetValue(rsData, "ProdId")
            ShoppingCartProdName = GetValue(rsData, "ProdName")
            ShoppingCartModel = GetValue(rsData, "Model")
            ShoppingCartPriceList = GetValue(rsData, "PriceList")

            SetVar("ShoppingCartIndex", Index)
            SetVar("ShoppingCartProdId", ShoppingCartProdId)
            SetVar("ShoppingCartProdName", ShoppingCartProdName)
            SetVar("ShoppingCartModel", ShoppingCartModel)
            SetVar("ShoppingCartPriceList", FormatNumber(ShoppingCartPriceList, AppHelper.NumberDecimal))
            SetVar("ShoppingCartQuatity", Quatity)
            SetVar("ShoppingCartSubSum", FormatNumber(CSng(ShoppingCartPriceList) * Quatity, AppHelper.NumberDecimal))
            Parse("DListShoppingCart")
            Index = Index + 1
        Loop

        ' Exactly 10 shows the fixed no-discount label. Any other value is formatted with
        ' DiscountDecimal.
        If userDiscount = 10 Then
            SetVar("userkk", "無折扣")
        Else
            SetVar("userkk", FormatNumber(userDiscount, AppHelper.DiscountDecimal))
        End If
        SetVar("Sum1", Sum1)
        SetVar("Sum2", Sum2)

        rsData.Close()
        rsData = Nothing

        SetVar("ShoppingCartNoRecords", "")
        Parse("FormShoppingCart", False)
    End Sub
    ''' <summary>
    ''' Doubles embedded single quotes, wraps the id in quotes, and appends it unless that quoted id
    ''' already occurs in the list. ProductList is ByRef, so the caller's string changes: "" plus 5
    ''' gives "'5'", then 7 gives "'5', '7'", and 5 again leaves it unchanged.
    ''' </summary>
    Sub PutToShopBag(ByVal ProdId, ByRef ProductList)
        ProdId = Replace(ProdId, "'", "''")
        If Len(ProductList) = 0 Then
            ProductList = "'" & ProdId & "'"
        Else
            If InStr(ProductList, "'" & ProdId & "'") <= 0 Then
                ProductList = ProductList & ", '" & ProdId & "'"
            End If
        End If
    End Sub

End Class
