Imports RainbowCart.AppHelper
Public Class reg_preview
    Inherits RainbowCartBaseForm

    ''' <summary>
    ''' The payment and carriage lists are parsed into their blocks before ShoppingCart_Show parses
    ''' FormShoppingCart at its end.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        InitBaseForm("reg_preview")
        ShoppingCart_Paydefault()
        ShoppingCart_Checkout()
        ShoppingCart_Show()
    End Sub

    ''' <summary>
    ''' Appends one DListPaydefault block per Paydefault row, with no filter, in the order the
    ''' reader returns them.
    ''' </summary>
    Sub ShoppingCart_Paydefault()
        Dim dr As OleDb.OleDbDataReader
        Dim sql As String
        sql = "select * from Paydefault"
        dr = ExecuteReader(sql)
        While dr.Read
            SetVar("ID", GetValue(dr, "ID"))
            SetVar("paytype", GetValue(dr, "paytype"))
            SetVar("paymark", GetValue(dr, "paymark"))
            SetVar("payurl", GetValue(dr, "payurl"))
            Parse("DListPaydefault", True)
        End While
        dr.Close()
        dr = Nothing
    End Sub
    Sub ShoppingCart_Checkout()
        Dim dr As OleDb.OleDbDataReader
        Dim sql As String
        sql = "select * from Carriage"
        dr = ExecuteReader(sql)
        ' Only the first carriage option is marked checked: the flag is set before the loop and
        ' cleared after each parsed row, so later rows render unchecked.
        SetVar("checked", "checked")
        While dr.Read
            SetVar("Num", GetValue(dr, "Num"))
            SetVar("CarriageType", GetValue(dr, "CarriageType"))
            SetVar("CarriageCost", GetValue(dr, "CarriageCost"))
            Parse("DListCarriage", True)
            SetVar("checked", "")
        End While
        dr.Close()
        dr = Nothing

    End Sub

    Sub ShoppingCart_Show()
        Dim itemArray = Session("ProductList")
        ' The session string is placed verbatim inside the IN list, so it must be a
        ' comma-separated list of ProdId literals; an empty cart redirects instead.
        If itemArray <> "" Then
            Dim dr As OleDb.OleDbDataReader
            Dim sql As String

            sql = "select * from ProdMain where ProdId in " & "(" & itemArray & ") order by ProdId"
            dr = ExecuteReader(sql)
            ' Loads the signed-in user's profile to prefill the form; if no row matches, these
            ' template variables are simply left unset.
            sql = "select * from UserMain where userid=" & ToSQL(Session("estore_userid"), "Text")
            Dim drAuth As OleDb.OleDbDataReader
            drAuth = ExecuteReader(sql)
            Dim UserName, CompPhone, ZipCode, Address, UserMail
            If drAuth.Read Then

                SetVar("UserName", GetValue(drAuth, "UserName"))
                SetVar("CompPhone", GetValue(drAuth, "CompPhone"))
                SetVar("ZipCode", GetValue(drAuth, "ZipCode"))
                SetVar("Address", GetValue(drAuth, "Address"))
                SetVar("UserMail", GetValue(drAuth, "UserMail"))
                ' The stored Sex value picks the variable name, so a value of 1 sets Sex1 to
                ' checked and marks that radio option.
                SetVar("Sex" & GetValue(drAuth, "Sex"), "checked")
            End If
            drAuth.Close()
            drAuth = Nothing
            Dim ShoppingCartProdId, ShoppingCartProdName, ShoppingCartPriceList, ShoppingCartQuatity As Object
            Dim ShoppingCartIndex
            Dim Sum
            ' The discount is in tenths of the price: 10 means full price and 8 means pay 80
            ' percent.
            Dim userDiscount = GetUserDiscount(Session("estore_userid"))
            While dr.Read

                Dim QFieldName = "Q_" & CStr(dr("ProdId"))
                ' Val turns a missing or non-numeric field into 0, which falls back to the session
                ' quantity and then to 1; for example, no Q_12 field and a session value of 3
                ' gives 3.
                Dim Quantity = CInt(Val(Request(QFieldName)))
                If Quantity <= 0 Then
                    Quantity = CInt(Session(QFieldName))
                    If Quantity <= 0 Then Quantity = 1
                End If
                ' The chosen quantity is stored so later pages keep it when the request no longer
                ' carries the field.
                Session(QFieldName) = Quantity
                ' The running total is taken at list price before any discount is applied.
                Sum += CSng(dr("PriceList")) * Quantity

                ShoppingCartProdId = GetValue(dr, "ProdId")
                ShoppingCartProdName = GetValue(dr, "ProdName")
                ShoppingCartPriceList = GetValue(dr, "PriceList")
                SetVar("ShoppingCartIndex", ShoppingCartIndex)
                SetVar("ShoppingCartProdId", ShoppingCartProdId)
                SetVar("ShoppingCartProdName", ShoppingCartProdName)
                SetVar("ShoppingCartPriceList", FormatNumber(ShoppingCartPriceList, NumberDecimal))
                SetVar("ShoppingCartQuatity", Quantity)

                SetVar("ShoppingCartSubSum", FormatNumber(CSng(ShoppingCartPriceList) * Quantity, NumberDecimal))

                Parse("DListShoppingCart", True)
                ShoppingCartIndex += 1
            End While

            ' A discount of 10 is shown as the no-discount label instead of a number.
            If userDiscount = 10 Then
                SetVar("userkk", "無折扣")
            Else
                SetVar("userkk", FormatNumber(userDiscount, DiscountDecimal))
            End If
            Dim Sum1 = FormatNumber(Sum, NumberDecimal)
            Dim Sum2
            ' The discount is applied to the whole total, so a total of 250 with discount 8 gives
            ' 250 * 8 / 10 = 200.
            Sum2 = FormatNumber(Sum * userDiscount / 10, NumberDecimal)
            SetVar("Sum1", Sum1)
            SetVar("Sum2", Sum2)
            dr.Close()
            dr = Nothing
        Else
            ' Response.Redirect ends the response by default, so the form below is not parsed for
            ' an empty cart.
            Response.Redirect("main.aspx")
        End If


        SetVar("ShoppingCartNoRecords", "")
        Parse("FormShoppingCart", False)
    End Sub

End Class
