' Lists orders for the admin with search, paging and soft deletion. Page_Load runs the delete
' first when btnDelete is posted, then ReBindDataGrid rebuilds the page, so removed orders vanish
' from the same response. Search filters are built only when btnSearch is posted and are kept in
' Session, so later paging links that carry just iPage still apply them. Status codes are shown
' through GetDefine, whose first call loads the whole OrderStatusType table into the
' OrderStatusType Hashtable and fills the DListStatustype template block as it goes.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class admin_order
    Inherits RainbowCartAdminBaseForm

    ''' <summary>
    ''' Maps a status code to its StatusDefine text; stays Nothing until the first GetDefine call
    ''' builds it, after which it is reused for the rest of the request.
    ''' </summary>
    Dim OrderStatusType As Hashtable

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此加入初始化 ASP.NET 網頁的使用者程式碼
        InitBaseForm("admin_order")

        ' The delete happens before ReBindDataGrid, so the count and the rows already reflect it.
        If GetParam("btnDelete") <> "" Then
            orderdel()
        End If

        ReBindDataGrid()

    End Sub


    ''' <summary>
    ''' Soft-deletes the posted orders by setting del, which ReBindDataGrid and its count filter
    ''' out. The comma list in the id field keeps only values that parse as Long, so "3, 7,x"
    ''' becomes "3,7" and only numbers reach the IN list.
    ''' </summary>
    Sub orderdel()
        Dim postedIds = Replace(Request.Form("id"), "'", "")

        Dim idList As New List(Of String)
        For Each idPart As String In Split(postedIds, ",")
            Dim idValue As Long
            If Long.TryParse(Trim(idPart), idValue) Then idList.Add(idValue.ToString())
        Next
        ' With no valid ids nothing is updated, so an empty IN () is never sent.
        If idList.Count = 0 Then Exit Sub

        ExecuteNonQuery("Update OrderList Set del=true where id in (" & String.Join(",", idList) & ")")
        '不顯示在前端
    End Sub

    ''' <summary>
    ''' Returns the display text for a status code, or Nothing for a code not in the table, such as
    ''' the empty string. The table is loaded only on the first call, and each row is also parsed
    ''' into DListStatustype, so the status dropdown is filled by whichever call comes first.
    ''' </summary>
    Function GetDefine(ByVal sStatus) As Object
        If OrderStatusType Is Nothing Then
            OrderStatusType = New Hashtable

            Dim dr As OleDbDataReader
            dr = ExecuteReader("select * from OrderStatusType")

            While dr.Read()
                Dim Status As Object
                Dim StatusDefine As Object


                Status = GetValue(dr, "Status")
                StatusDefine = GetValue(dr, "StatusDefine")

                ' Hashtable.Add throws on a repeated key, so Status values in the table must be
                ' unique.
                OrderStatusType.Add(Status, StatusDefine)

                SetVar("Status", Status)
                SetVar("StatusDefine", StatusDefine)
                Parse("DListStatustype", True)
            End While
            dr.Close()
            dr = Nothing
        End If

        Return OrderStatusType(sStatus)
    End Function


    ''' <summary>
    ''' Builds one page of non-deleted orders, newest first, plus the page navigator and dropdown.
    ''' </summary>
    Sub ReBindDataGrid()
        ' Put user code to initialize the page here

        Dim sCondition As Object = " Where del=false "
        Dim sOrder As Object = " order by OrderTime desc,ID"
        Dim sSQL As Object = ""
        Dim SearchString As Object = "" '储存查询条件

        Dim iRowCount As Object = 0
        Dim pageSize As Object = 10
        Dim iTotalCount As Object
        Dim pageCount As Object
        Dim iPage As Integer
        Dim dr As OleDbDataReader

        ' Each condition starts with " and", so it can be appended directly after the del=false
        ' filter.
        If GetParam("btnSearch") <> "" Then
            Dim UserId = GetParam("UserId")
            Dim RecUserName = GetParam("RecUserName")
            Dim OrderNum = GetParam("OrderNum")
            Dim Status = GetParam("Status")
            Dim OrderTime = GetParam("OrderTime")

            If UserId <> "" Then
                SearchString = SearchString & " and ( UserId like " & ToSQL("%" + UserId + "%", "Text")
                SearchString = SearchString & " or UserName like " & ToSQL("%" + UserId + "%", "Text") & ") "
            End If
            If RecUserName <> "" Then
                SearchString = SearchString & " and RecUserName like " & ToSQL("%" + RecUserName + "%", "Text")
            End If
            If OrderNum <> "" Then
                SearchString = SearchString & " and OrderNum like " & ToSQL("%" + OrderNum + "%", "Text")
            End If
            If Status <> "" Then
                SearchString = SearchString & " and Status = " & ToSQL(Status, "Text")
            End If

            If OrderTime <> "" Then
                SearchString = SearchString & " and OrderTime like " & ToSQL("%" + OrderTime + "%", "Text")
            End If

            ' This is stored only on a search post; a search with every field empty stores an
            ' empty string and clears the earlier filters.
            Session("admin_order_sSearch") = SearchString
        End If


        sCondition = sCondition & Session("admin_order_sSearch")


        ' The count uses the same filter as the listing, so pageCount matches the rows that can be
        ' shown.
        iTotalCount = DLookUp("OrderList", "count(1)", "del=false" & Session("admin_order_sSearch"))
        ' CLng rounds, so the next line adds a page when the rounding went down. For example, 25
        ' rows gives 2.5, which rounds to 2, and 20 < 25 raises it to 3. By contrast, 35 rows
        ' gives 3.5, which rounds to 4 and already covers every row.
        pageCount = CLng(iTotalCount / pageSize)
        If pageCount * pageSize < iTotalCount Then pageCount = pageCount + 1

        ' Prefixing "0" turns a missing iPage into "0" and "3" into "03", which converts to 3; a
        ' page of 0 then becomes page 1.
        iPage = String.Format("0{0}", GetParam("iPage"))
        If iPage = 0 Then iPage = 1

        SetVar("iTotalCount", iTotalCount)
        SetVar("iPageCount", pageCount)
        SetVar("iPage", iPage)

        SetVar("Today", Today)
        SetVar("Yesterday", DateAdd(DateInterval.Day, -1, Today))

        ' Earlier pages are skipped by excluding the IDs of the first pageSize*(iPage-1) rows
        ' under the same filter and order. For page 3 that excludes the top 20 IDs and then takes
        ' the next 10.
        If iPage > 1 Then sCondition = sCondition & " And ID not in (Select top " & pageSize * (iPage - 1) & " ID From OrderList " & sCondition & sOrder & ")"
        sSQL = "select top " & pageSize & " * from OrderList "
        sSQL = sSQL & sCondition & sOrder


        dr = ExecuteReader(sSQL)

        ' GetDefine("") is called here only for its side effect of loading and parsing the status
        ' list, so the search dropdown still appears when there are no orders.
        If dr.HasRows = False Then
            SetVar("DListOrderList", "")
            SetVar("OrderListStatus", GetDefine(""))
            Parse("OrderListNoRecords", False)
            Parse("FormOrderList", False)
            '判断有无资料

            dr.Close()
            dr = Nothing
            Return
        End If

        iRowCount = 0
        While dr.Read() And iRowCount < pageSize
            Dim OrderListID As Object
            Dim OrderListOrderNum As Object
            Dim OrderListUserId As Object
            Dim OrderListUserName As Object
            Dim OrderListRecUserName As Object
            Dim OrderListOrderTime As Object
            Dim OrderListStatus As Object
            Dim OrderListOrderSum As Object

            OrderListID = GetValue(dr, "ID")
            OrderListOrderNum = GetValue(dr, "OrderNum")
            OrderListUserId = GetValue(dr, "UserId")
            OrderListUserName = GetValue(dr, "UserName")
            OrderListRecUserName = GetValue(dr, "RecUserName")
            OrderListOrderTime = GetValue(dr, "OrderTime")
            ' Status goes through GetDefine, so the grid shows the StatusDefine text rather than
            ' the code.
            OrderListStatus = GetDefine(GetValue(dr, "Status"))
            OrderListOrderSum = GetValue(dr, "OrderSum")


            ' Orders with no UserId are labelled as guest orders in place of a user name.
            If OrderListUserId = "" Then
                OrderListUserName = "訪客"
            End If

            SetVar("OrderListID", OrderListID)
            SetVar("OrderListOrderNum", OrderListOrderNum)
            SetVar("OrderListUserId", OrderListUserId)
            SetVar("OrderListUserName", OrderListUserName)
            SetVar("OrderListRecUserName", OrderListRecUserName)
            SetVar("OrderListOrderTime", OrderListOrderTime)
            SetVar("OrderListStatus", OrderListStatus)

            SetVar("OrderListOrderSum", FormatNumber(OrderListOrderSum, AppHelper.NumberDecimal))

            Parse("DListOrderList", True)

            iRowCount = iRowCount + 1

        End While
        dr.Close()
        dr = Nothing

        SetVar("PrevPage", iPage - 1)
        SetVar("NextPage", iPage + 1)

        ' The "_" marker is set on the first and last pages; when pageCount is 1, both are set.
        If iPage = 1 Then SetVar("NavigatorFirstPage", "_")
        If iPage = pageCount Then SetVar("NavigatorLastPage", "_")

        Dim strNavigator As String = ""
        Dim strDropdown As String = ""

        ' The current page is plain text and is selected in the dropdown. Other pages link with
        ' only iPage and rely on the Session filter.
        For i As Integer = 1 To pageCount
            If i = iPage Then
                strNavigator = strNavigator & i & "&nbsp;&nbsp;  "
                strDropdown = strDropdown & "<option value='" & i & "' selected>" & i
            Else
                strNavigator = strNavigator & "<a href=""?iPage=" & i & """>" & i & "</a>　"
                strDropdown = strDropdown & "<option value='" & i & "'>" & i
            End If
        Next

        SetVar("CurrentPage", strNavigator)
        SetVar("DropdownCurrentPage", strDropdown)

        ' Rows were found, so the no-records block is emptied.
        SetVar("OrderListNoRecords", "")

        Parse("FormOrderList", False)


    End Sub

    ''' <summary>
    ''' Overrides the base form's security check with the "order" flag.
    ''' </summary>
    Protected Overrides Sub CheckSecurity()
        CheckFlag("order")
    End Sub

End Class
