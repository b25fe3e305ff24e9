''' <summary>
''' Shows one product's detail page. Page_Load takes ProdId from the request, reads the matching
''' ProdMain row, and sets its fields as template variables, handling sold-out and unpriced
''' products. It also passes the row's ProdNum to AddClickTimes. The row's ProdNum, LarCode and
''' MidCode are kept in fields, and ShowOtherImages and ShowOtherProd use them with ProdId to list
''' extra images and up to three other online products of the same category. These helpers are
''' called only after that row has been read, and the surrounding page frame comes from
''' RainbowCartBaseForm.
''' </summary>
Public Class product_content
    Inherits RainbowCartBaseForm
    ''' <summary>
    ''' Holds the request value after it has passed through ToSQL. Page_Load and ShowOtherImages
    ''' paste it directly into their WHERE clauses.
    ''' </summary>
    Dim ProdId As String
    ''' <summary>
    ''' Set from the main row so that ShowOtherProd can exclude that product. ShowOtherProd then
    ''' overwrites ProdNum and larcd with each related row, so afterwards they hold the last related
    ''' product's values.
    ''' </summary>
    Dim ProdNum
    Dim larcd
    Dim midcd

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此加入任何初始設定的網頁程式碼以初始化網頁
        ProdId = ToSQL(GetParam("ProdId"))
        InitBaseForm("product_content")

        Dim sqlstr As String = ""

        Dim where As String = ""
        Dim order As String = ""
        Dim FormTitle As String = ""
        Dim last As Boolean = False
        Dim Items As Integer = 6
        Dim iCount As Integer = 0

        SetVar("TransitParams", "")
        SetVar("FormParams", "")

        where = " Where ProdId=" & ProdId
        Order = ""
        sqlstr = "select top 1 * from ProdMain " & where & Order

        SetVar("FormTitle", FormTitle)

        Dim dr As Data.OleDb.OleDbDataReader = ExecuteReader(sqlstr)
        ' With no matching product the page returns here, so no click is counted and neither the
        ' image list nor the related-product list is built. This path renders the ProductMarquee
        ' blocks.
        If dr.HasRows = False Then
            dr.Close()
            dr = Nothing
            SetVar("DListProductMarquee", "")
            Parse("ProductMarqueeNoRecords", False)
            Parse("FormProductMarquee", False)
            Exit Sub
        End If

        Items = 1
        iCount = 0

        Do While dr.Read And iCount < Items      '傳回值為True才繼續回圈
            '有效位置
            Dim ItemProdId = GetValue(dr, "ProdId")
            Dim ImgFull = GetValue(dr, "ImgFull")
            Dim ImgPrev = GetValue(dr, "ImgPrev")
            Dim ImgFullWidth = GetValue(dr, "ImgFullWidth")
            Dim ImgFullHeight = GetValue(dr, "ImgFullHeight")
            Dim ProdName = GetValue(dr, "ProdName")
            Dim Model = GetValue(dr, "Model")
            Dim ProdDisc = GetValue(dr, "ProdDisc")
            Dim MemoSpec = GetValue(dr, "MemoSpec")
            Dim PriceList = GetValue(dr, "PriceList")

            ' Or evaluates both sides, so Quantity is converted even when the price is 0. A price
            ' of 0 or a stock of 0 hides the element that uses aDisplay and shows the sold-out
            ' text. CInt throws on a non-numeric value.
            If CInt(PriceList) = 0 Or CInt(GetValue(dr, "Quantity")) = 0 Then
                SetVar("aDisplay", "style='display:none'")
                SetVar("aDisplay2", "已售完")
            Else
                SetVar("aDisplay", "")
                SetVar("aDisplay2", "")
            End If

            ' For example, PriceList 0 with Quantity 5 is still marked sold out, and the displayed
            ' price becomes the price-not-set text.
            If CInt(PriceList) = 0 Then
                PriceList = "售價未定"
            End If

            Dim PriceOrigin = GetValue(dr, "PriceOrigin")
            Dim ClickTimes = GetValue(dr, "ClickTimes")

            ' Converted in number form because ShowOtherProd places it in a SQL comparison.
            ProdNum = ToSQL(GetValue(dr, "ProdNum"), "Number")
            AddClickTimes(ProdNum)

            ' Kept in ToSQL form for the category and subcategory filters in ShowOtherProd.
            larcd = ToSQL(GetValue(dr, "LarCode"))
            midcd = ToSQL(GetValue(dr, "MidCode"))

            SetVar("product_contentIndex", iCount)
            SetVar("product_contentProdId", ItemProdId)
            SetVar("product_contentImgPrev", ImgPrev)
            SetVar("product_contentImgFull", ImgFull)
            SetVar("product_contentImgWidth", ImgFullWidth)
            SetVar("product_contentImgHeight", ImgFullHeight)
            SetVar("product_contentProdName", ProdName)
            SetVar("product_contentModel", Model)
            SetVar("product_contentMemoSpec", MemoSpec)
            SetVar("product_contentProdDisc", ProdDisc)
            SetVar("product_contentPriceList", PriceList)
            SetVar("product_contentPriceOrigin", PriceOrigin)
            SetVar("product_contentClickTimes", ClickTimes)

            Parse("DListproduct_content", True)
            '========================================================
            iCount = iCount + 1

        Loop

        dr.Close()
        dr = Nothing

        SetVar("product_contentNoRecords", "")
        Parse("Formproduct_content", False)

        ' These calls must stay after the loop, because both read fields that the loop fills.
        Call ShowOtherImages()
        Call ShowOtherProd()

    End Sub

    Sub ShowOtherImages()
        Dim dr As Data.OleDb.OleDbDataReader
        Dim sqlstr As String  '查詢指令

        sqlstr = "Select * from FileOther Where ProdId=" & ProdId
        dr = ExecuteReader(sqlstr)

        ' With no extra images the whole FormOtherImages block is emptied. Unlike the other lists
        ' there is no early return, so the reader is closed below on both paths.
        If dr.HasRows = False Then
            SetVar("FormOtherImages", "")
        Else
            Do While dr.Read
                SetVar("FilePath", GetValue(dr, "FilePath"))
                Parse("DListOtherImages", True)
            Loop
        End If

        dr.Close()
        dr = Nothing

    End Sub

    Sub ShowOtherProd()
        Dim where As String = ""
        Dim order As String = ""
        Dim FormTitle As String = ""
        Dim last As Boolean = False
        Dim Items As Integer = 3
        Dim iCount As Integer = 0
        Dim dr As Data.OleDb.OleDbDataReader
        Dim sqlstr As String  '查詢指令

        where = " where online=true and ProdNum<>" & ProdNum

        where = where & " and larcode=" & larcd
        ' When OtherProdRange is true, the match narrows from the same category to the same
        ' subcategory as well.
        If ToBoolean(getConfig("OtherProdRange")) Then
            where = where & " and midcode=" & midcd
        End If

        order = " order by ClickTimes desc,AddDate desc"
        ' Items supplies the TOP count, so TOP 3 here and the loop cap of 3 stay in step.
        sqlstr = "select top " & Items & " * from ProdMain " & where & order

        dr = ExecuteReader(sqlstr)
        If dr.HasRows = False Then
            dr.Close()
            dr = Nothing
            SetVar("DListShowOtherProd", "")
            Parse("ShowOtherProdNoRecords", False)
            Parse("FormShowOtherProd", False)
            Exit Sub
        End If

        Items = 3
        iCount = 0

        Do While dr.Read And iCount < Items      '傳回值為True才繼續回圈
            '有效位置
            Dim ProdId = GetValue(dr, "ProdId")
            Dim ImgPrev = GetValue(dr, "ImgPrev")
            Dim ImgPrevHeight = GetValue(dr, "ImgPrevHeight")
            Dim ImgPrevWidth = GetValue(dr, "ImgPrevWidth")


            Dim ProdName = GetValue(dr, "ProdName")
            Dim ProdDisc = GetValue(dr, "ProdDisc")
            Dim MemoSpec = GetValue(dr, "MemoSpec")
            Dim PriceList = GetValue(dr, "PriceList")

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

            Dim PriceOrigin = GetValue(dr, "PriceOrigin")
            Dim ClickTimes = GetValue(dr, "ClickTimes")

            ' These writes replace the main product's values in the shared fields.
            ProdNum = ToSQL(GetValue(dr, "ProdNum"), "Number")
            larcd = ToSQL(GetValue(dr, "LarCode"))

            SetVar("ShowOtherProdIndex", iCount)

            SetVar("ShowOtherProdProdId", ProdId)
            SetVar("ShowOtherProdImgPrev", ImgPrev)
            SetVar("ShowOtherProdImgPrevWidth", ImgPrevWidth)
            SetVar("ShowOtherProdImgPrevHeight", ImgPrevHeight)
            SetVar("ShowOtherProdProdName", ProdName)
            SetVar("ShowOtherProdMemoSpec", MemoSpec)
            SetVar("ShowOtherProdProdDisc", ProdDisc)
            SetVar("ShowOtherProdPriceList", PriceList)
            SetVar("ShowOtherProdPriceOrigin", PriceOrigin)
            SetVar("ShowOtherProdClickTimes", ClickTimes)
            ' ParseList receives the TR tags, the zero-based row index and 3, which is the same
            ' number as the item cap.
            ParseList("DListShowOtherProd", "<TR>", "</TR>", iCount, 3)
            '========================================================
            iCount = iCount + 1

        Loop

        dr.Close()
        dr = Nothing

        SetVar("ShowOtherProdNoRecords", "")
        Parse("FormShowOtherProd", False)

    End Sub

End Class
