' Shows one order with its detail lines and lets the admin edit the recipient fields, notes, memo
' and status. Page_Load reads OrderNum from the request; when send is posted, UpdateData writes
' first, so the ReBindDataGrid that follows shows the saved values. ReBindDataGrid reads the
' OrderList row and then the OrderDetail lines, recomputing the totals from those lines.
' BindStatus fills the status dropdown with the order's current status selected.
Imports System
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text


Public Class admin_order_edit
    Inherits RainbowCartAdminBaseForm

    ''' <summary>
    ''' Holds the order number from the request, shared by the update and the display.
    ''' </summary>
    Dim OrderNum

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        InitBaseForm("admin_order_edit")

        OrderNum = GetParam("OrderNum")
        If GetParam("send") <> "" Then
            UpdateData(OrderNum)
        End If

        ReBindDataGrid(OrderNum)

    End Sub

    ''' <summary>
    ''' Builds the SET list only from non-empty fields, so leaving a field blank keeps its stored
    ''' value rather than clearing it. Each fragment ends with a comma and LastModifytime is always
    ''' appended last, so the clause is well formed even when no field was sent. Parameters are
    ''' added in the same order as their placeholders appear.
    ''' </summary>
    Sub UpdateData(ByVal OrderNum)
        Dim paras As New ArrayList       '将update資料放在paras
        Dim sb As New StringBuilder

        If Request("RecUserName") <> "" Then
            sb.Append("RecUserName=@RecUserName,")
            paras.Add(New Object() {"@RecUserName", Request("RecUserName")})
        End If

        If Request("RecCompPhone") <> "" Then
            sb.Append("RecCompPhone=@RecCompPhone,")
            paras.Add(New Object() {"@RecCompPhone", Request("RecCompPhone")})
        End If

        If Request("RecZipCode") <> "" Then
            sb.Append("RecZipCode=@RecZipCode,")
            paras.Add(New Object() {"@RecZipCode", Request("RecZipCode")})
        End If

        If Request("RecAddress") <> "" Then
            sb.Append("RecAddress=@RecAddress,")
            paras.Add(New Object() {"@RecAddress", Request("RecAddress")})
        End If

        If Request("Notes") <> "" Then
            sb.Append("Notes=@Notes,")
            paras.Add(New Object() {"@Notes", Request("Notes")})
        End If

        If Request("Memo") <> "" Then
            sb.Append("Memo=@Memo,")
            paras.Add(New Object() {"@Memo", Request("Memo")})
        End If

        If Request("Status") <> "" Then
            sb.Append("Status=@Status,")
            paras.Add(New Object() {"@Status", Request("Status")})
        End If

        ' Today() gives the date without the time of day.
        paras.Add(New Object() {"@LastModifytime", Today()})

        paras.Add(New Object() {"@OrderNum", OrderNum})

        ExecuteNonQuery(String.Format("Update OrderList Set {0}LastModifytime=@LastModifytime where OrderNum=@OrderNum", sb.ToString()), paras)
        '更新語法 
    End Sub


    Sub ReBindDataGrid(ByVal OrderNum)
        ' Put user code to initialize the page here
        SetVar("setBillNo", OrderNum)
        Dim Sql As Object = "Select * from OrderList Where OrderNum=" & ToSQL(OrderNum, "Text")
        Dim dr As OleDbDataReader
        dr = ExecuteReader(Sql)

        ' 如果读到资料

        If Not dr.Read() Then   '读取资料
            dr.Close()
            dr = Nothing
            Return
        End If

        Sql = "Select * from OrderDetail Where OrderNum=" & ToSQL(OrderNum, "Text")
        Dim dr1 As OleDbDataReader
        dr1 = ExecuteReader(Sql)

        SetVar("setUserId", GetValue(dr, "UserId"))
        SetVar("setCarriageType", GetValue(dr, "pei"))
        SetVar("setPayType", GetValue(dr, "PayType"))
        SetVar("setOrderdate", Replace((GetValue(dr, "OrderTime")), "/", "-"))
        SetVar("setCompPhone", GetValue(dr, "CompPhone"))
        SetVar("setZipCode", GetValue(dr, "ZipCode"))
        SetVar("setAddress", GetValue(dr, "Address"))
        SetVar("setRecUserName", GetValue(dr, "RecUserName"))
        SetVar("setRecCompPhone", GetValue(dr, "RecCompPhone"))
        SetVar("setRecZipCode", GetValue(dr, "RecZipCode"))
        SetVar("setRecAddress", GetValue(dr, "RecAddress"))

        ' Any Sex value other than "1" or "0" leaves setSex unset.
        If GetValue(dr, "Sex") = "1" Then
            SetVar("setSex", "先生")
        ElseIf GetValue(dr, "Sex") = "0" Then
            SetVar("setSex", "小姐")
        End If

        Dim thiskou = GetValue(dr, "thiskou")
        Dim statusType = GetValue(dr, "Status")
        ' Status 99 hides the status form and makes the fields read-only; any other status keeps
        ' the form and clears the no-records block.
        If statusType <> "99" Then
            SetVar("StatustypeNoRecords", "")
        Else
            SetVar("FormStatustype", "")
            SetVar("Readonly", "Readonly")
        End If
        BindStatus(statusType)
        ' thiskou is divided by 10 below, so 10 means full price and is shown as no discount,
        ' while 8 is shown as 8 and yields 80% of the sum.
        If thiskou = 10 Then
            SetVar("userkk", "無折扣")
        Else
            SetVar("userkk", FormatNumber(thiskou, AppHelper.DiscountDecimal))
        End If

        SetVar("setNotes", GetValue(dr, "Notes"))
        SetVar("setCarriageCost", GetValue(dr, "fei"))
        SetVar("OrderSum", GetValue(dr, "OrderSum"))
        SetVar("setMemo", GetValue(dr, "Memo"))

        dr.Close()
        dr = Nothing

        ' dLastSum is untyped and starts as Nothing; each += adds price times quantity.
        Dim dLastSum
        Dim dSum As String
        Dim dprice

        While dr1.Read()
            dprice = GetValue(dr1, "BuyPrice")

            Dim pQuatity As Object
            pQuatity = GetValue(dr1, "ProdUnit")

            SetVar("ShoppingCartProdId", GetValue(dr1, "ProdId"))
            SetVar("ShoppingCartProdName", GetValue(dr1, "ProdName"))
            SetVar("ShoppingCartPriceList", FormatNumber(dprice, AppHelper.NumberDecimal))
            SetVar("ShoppingCartQuatity", pQuatity)
            ' Each subtotal is price times quantity, for example 120 * 3 = 360, formatted with
            ' NumberDecimal.
            SetVar("ShoppingCartSubSum", FormatNumber(CSng(dprice) * pQuatity, AppHelper.NumberDecimal))

            dLastSum += CSng(dprice) * pQuatity

            Parse("DListShoppingCart", True)
        End While

        dr1.Close()
        dr1 = Nothing
        dSum = FormatNumber(dLastSum, AppHelper.NumberDecimal)

        Dim dDiscountedSum As String

        ' Applies the discount to the recomputed line total; for example, 500 with thiskou 8 gives
        ' 500 * 8 / 10 = 400.
        dDiscountedSum = FormatNumber(dLastSum * thiskou / 10, AppHelper.NumberDecimal)

        ' Sum1 and Sum2 come from the detail lines, while OrderSum above is the stored total.
        SetVar("Sum1", dSum)
        SetVar("Sum2", dDiscountedSum)
    End Sub

    ''' <summary>
    ''' Lists every status in code order and marks the one equal to sStatus as selected.
    ''' </summary>
    Public Sub BindStatus(ByVal sStatus)
        Dim dr As OleDbDataReader
        dr = ExecuteReader("select * from OrderStatusType order by Status")
        While dr.Read()
            Dim Status As Object
            Dim selected As Object

            Status = GetValue(dr, "Status")
            selected = ""
            If Status = sStatus Then selected = " selected "

            SetVar("selected", selected)
            SetVar("Status", Status)
            SetVar("StatusDefine", GetValue(dr, "StatusDefine"))

            Parse("DListStatustype", True)
        End While
        dr.Close()
        dr = Nothing
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("order")
    End Sub


End Class
