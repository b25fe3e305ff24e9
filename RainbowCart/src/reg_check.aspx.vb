Imports System.Data
Imports System.Web.Mail
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Data.OleDb
Imports System.IO
Imports MailPost

Public Class reg_check
    Inherits RainbowCartBaseForm
    Dim ProductList, OrderSum, userDiscount, Sex, CarriageCost

    ''' <summary>
    ''' Page_Load copies the posted buyer, recipient, payment and carriage fields into template
    ''' variables, builds the product id list, and always renders the cart. When the form itself
    ''' posts a ProductList, it also places the order and hides the pagestate1 block; otherwise it
    ''' hides the pagestate2 block instead.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call InitBaseForm("reg_check")
        Dim CarriageType
        Dim sSQL As String, rs As OleDbDataReader
        Dim Paydefault As Object = GetPaydefault(GetParam("Paydefault"))
        SetVar("setiPaydefault", GetParam("Paydefault"))
        SetVar("setPaydefault", Paydefault)
        ' If no Carriage row matches the number, CarriageType and CarriageCost stay unset and none
        ' of the carriage or order-date variables are filled. Checkout then stores those unset
        ' values in pei and fei.
        sSQL = "Select * from Carriage Where Num=" & ToSQL(GetParam("CarriageType"), "Number")
        rs = ExecuteReader(sSQL)
        If rs.Read Then
            SetVar("setiCarriageType", GetParam("CarriageType"))
            CarriageType = GetValue(rs, "CarriageType")
            SetVar("setCarriageType", CarriageType)
            CarriageCost = GetValue(rs, "CarriageCost")
            SetVar("setCarriageCost", CarriageCost)
            ' The date string follows the server culture's short date format, with any slashes
            ' turned into dashes.
            SetVar("setOrderdate", Replace(Today, "/", "-"))
        End If
        rs.Close()
        rs = Nothing
        SetVar("setUserName", GetParam("UserName"))
        SetVar("setCompPhone", GetParam("CompPhone"))
        SetVar("setZipCode", GetParam("ZipCode"))
        SetVar("setAddress", GetParam("Address"))
        SetVar("setUserMail", GetParam("UserMail"))
        SetVar("setRecUserName", GetParam("RecUserName"))
        SetVar("setRecCompPhone", GetParam("RecCompPhone"))
        SetVar("setRecZipCode", GetParam("RecZipCode"))
        SetVar("setRecAddress", GetParam("RecAddress"))
        ' Sex is kept in the class field because ShoppingCart_Checkout later adds it as an
        ' optional order column.
        Sex = GetParam("Sex")
        SetVar("setiSex", Sex)
        ' Only the codes "1" and "0" produce a title; any other value leaves setSex unset.
        If Sex = "1" Then
            SetVar("setSex", "先生")
        ElseIf Sex = "0" Then
            SetVar("setSex", "小姐")
        End If
        SetVar("setNotes", GetParam("Notes"))
        ' A posted ProductList takes priority over the session copy. Both pass through ToIdList,
        ' so ProductList only ever holds quoted alphanumeric ids or an empty string.
        If GetParam("ProductList") = "" Then
            ProductList = ToIdList(CStr(Session("ProductList")))
        Else
            ProductList = ToIdList(GetParam("ProductList"))
        End If
        ' Response.Redirect with a single argument ends the response, so nothing below runs for an
        ' empty or fully filtered list.
        If ProductList = "" Then
            Response.Redirect("default.aspx")
        Else
            SetVar("ProductList", ProductList)
        End If

        ' ShoppingCart_Show must run before checkout, because it sets userDiscount and OrderSum,
        ' which the order insert reads.
        Call ShoppingCart_Show()
        If GetParam("ProductList") <> "" Then
            Dim uid = Session("estore_userid")
            ' A missing or empty session user id compares equal to "" under late binding, so the
            ' order is recorded under this guest label instead.
            If uid = "" Then uid = "訪客"
            Call ShoppingCart_Checkout(uid, CarriageType, Paydefault)
            SetVar("pagestate1", "style=""display:none"" ")
        Else
            SetVar("pagestate2", "style=""display:none"" ")
        End If
    End Sub

    ''' <summary>
    ''' Splits on commas, trims spaces and then single quotes from each item, and keeps only items
    ''' made wholly of ASCII letters and digits, re-quoted and comma joined. For example, " 12,'A7',
    ''' x-1 ,," becomes "'12','A7'". Duplicates are kept, and Nothing or no valid item yields "".
    ''' </summary>
    Private Function ToIdList(ByVal list As String) As String
        Dim sb As New StringBuilder
        If list Is Nothing Then Return ""
        For Each item As String In list.Split(","c)
            Dim id As String = item.Trim().Trim("'"c)
            ' Only items that pass this check can reach the IN (...) lists in ShoppingCart_Show
            ' and ShoppingCart_Checkout, which concatenate ProductList directly into SQL text.
            If Regex.IsMatch(id, "^[A-Za-z0-9]+$") Then
                If sb.Length > 0 Then sb.Append(",")
                sb.Append("'" & id & "'")
            End If
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Checkout writes one OrderList header and then one OrderDetail row per product, all inside a
    ''' single transaction. It builds an HTML item table while doing so, commits, clears the session
    ''' cart, fills the mail template and mails the customer and the admin. The early exit on an
    ''' empty session list means a repeated post after a successful order writes nothing.
    ''' </summary>
    Public Sub ShoppingCart_Checkout(ByVal Name, ByVal CarriageType, ByVal PayType)
        If Session("ProductList") = "" Then Exit Sub
        Dim rs2 As OleDbDataReader, sSQL As String
        ' Each part is trimmed or zero-padded to two characters. For example, month 7 becomes "07"
        ' and a year ending in 31 becomes "31".
        Dim OrderDate1 = Right(Today.Year, 2)
        Dim OrderDate2 = Right("00" & Today.Month, 2)
        Dim OrderDate3 = Right("00" & Today.Day, 2)
        Dim OrderDate = OrderDate1 & OrderDate2 & OrderDate3
        Dim OrderTime1 = Right("00" & Hour(Now), 2)
        Dim OrderTime2 = Right("00" & Minute(Now), 2)
        Dim OrderTime3 = Right("00" & Second(Now), 2)
        Dim UserName = GetParam("UserName")
        Dim BuyerTEL = GetParam("CompPhone")
        Dim ZipCode = GetParam("ZipCode")
        Dim Address = GetParam("Address")
        Dim UserMail = GetParam("UserMail")

        Dim RecUserName = GetParam("RecUserName")
        Dim RecPhone = GetParam("RecPhone")
        Dim RecTEL = GetParam("RecCompPhone")
        Dim RecZipCode = GetParam("RecZipCode")
        Dim RecAddress = GetParam("RecAddress")
        Dim ODNotes = GetParam("Notes")
        Dim RecTime = GetParam("RecTime")
        Dim paybackurl = GetParam("paybackurl")
        Dim Gettime = GetParam("Gettime")
        Dim recpei = CarriageType
        Dim fei = CarriageCost
        Dim Recmail = GetParam("Recmail")

        Dim thisPeopleNo = OrderTime1 & OrderTime2 & OrderTime3
        ' The order number has the form yyMMdd-HHmmss; for example, 09:03:04 on the 5th of July
        ' gives a number ending in "0705-090304".
        Dim OrderNum = OrderDate1 & OrderDate2 & OrderDate3 & "-" & OrderTime1 & OrderTime2 & OrderTime3
        SetVar("setinBillNo", OrderNum)
        ' rs2 reads the products while every insert goes through conn under trans, so the reader
        ' stays open until commit or rollback.
        sSQL = "select * from ProdMain where ProdId in (" & ProductList & ") order by ProdId"
        rs2 = ExecuteReader(sSQL)
        Dim conn As New OleDbConnection(strConn)
        If conn.State = ConnectionState.Closed Then conn.Open()
        Dim trans As OleDbTransaction = conn.BeginTransaction
        Dim params As New ArrayList

        ' {0} receives the optional column names and {1} their placeholders, both built from sn.
        ' For example, a phone and notes give ",@CompPhone,@Notes" and ",CompPhone,Notes".
        Dim sqlFormat As String = "Insert into OrderList(UserId,OrderNum,UserName,Address,UserMail,RecUserName,OrderSum,RecAddress,pei,fei,PayType,thiskou{0}) values(@UserId,@OrderNum,@UserName,@Address,@UserMail,@RecUserName,@OrderSum,@RecAddress,@pei,@fei,@PayType,@thiskou{1})"
        Dim sn As New StringBuilder
        params.Add(New Object() {"@UserId", Name})
        params.Add(New Object() {"@OrderNum", OrderNum})
        params.Add(New Object() {"@UserName", UserName})
        params.Add(New Object() {"@Address", Address})
        params.Add(New Object() {"@UserMail", UserMail})
        params.Add(New Object() {"@RecUserName", RecUserName})
        ' OrderSum is the formatted string produced by ShoppingCart_Show, so CDec parses it back
        ' using the current culture.
        params.Add(New Object() {"@OrderSum", CDec(OrderSum)})
        params.Add(New Object() {"@RecAddress", RecAddress})
        params.Add(New Object() {"@pei", recpei})
        params.Add(New Object() {"@fei", fei})
        params.Add(New Object() {"@PayType", PayType})
        params.Add(New Object() {"@thiskou", userDiscount})
        ' Each optional field adds its parameter and its placeholder together. OLE DB binds
        ' parameters by position, so this order must stay aligned with sn.
        If BuyerTEL <> "" Then
            params.Add(New Object() {"@CompPhone", BuyerTEL})
            sn.Append(",@CompPhone")
        End If
        If RecTEL <> "" Then
            params.Add(New Object() {"@recCompPhone", RecTEL})
            sn.Append(",@recCompPhone")
        End If
        If Gettime <> "" Then
            params.Add(New Object() {"@gettime", Gettime})
            sn.Append(",@gettime")
        End If
        If ZipCode <> "" Then
            params.Add(New Object() {"@ZipCode", ZipCode})
            sn.Append(",@ZipCode")
        End If
        If RecZipCode <> "" Then
            params.Add(New Object() {"@RecZipCode", RecZipCode})
            sn.Append(",@RecZipCode")
        End If
        If RecTime <> "" Then
            params.Add(New Object() {"@RecTime", RecTime})
            sn.Append(",@RecTime")
        End If
        If Recmail <> "" Then
            params.Add(New Object() {"@Recmail", Recmail})
            sn.Append(",@Recmail")
        End If
        If Sex <> "" Then
            params.Add(New Object() {"@Sex", Sex})
            sn.Append(",@Sex")
        End If
        If ODNotes <> "" Then
            params.Add(New Object() {"@Notes", ODNotes})
            sn.Append(",@Notes")
        End If
        Try
            ' On failure the header insert is rolled back and the method exits without sending
            ' mail or clearing the session cart, so the customer can retry.
            ExecuteNonQuery(conn, String.Format(sqlFormat, sn.ToString.Replace("@", ""), sn.ToString), params, trans)
        Catch ex As Exception
            Response.Write(" 操作訂單列表發生錯誤！！")
            trans.Rollback()
            conn.Close()
            rs2.Close()
            rs2 = Nothing
            Exit Sub
        End Try

        Dim iTotal As Decimal = 0, sndbody As New StringBuilder("<table width=""65%"" border=""1"" cellpadding=""2"" cellspacing=""0"" style=""border-color=#6699CC;font-size: 0.85em;""><tr><td>")
        sndbody.Append("<table width=""100%"" border=""0"" cellspacing=""1"" cellpadding=""5"" style=""font-family: Arial,Helvetica, sans-serif"">")
        sndbody.Append("<tr bgcolor=""#0099CC""><td width=""16%"" align=""center""><font color=""#FFFFFF"">產品編號</font></td>" _
            & "<td width=""26%""><font color=""#FFFFFF"">產品名稱</font></td>" _
            & "<td width=""16%"" align=""center""><font color=""#FFFFFF"">產品規格</font></td>" _
            & "<td width=""16%"" align=""center""><font color=""#FFFFFF"">購買數量</font></td>" _
            & "<td width=""16%"" align=""right"" bgcolor=""#0099CC""><font color=""#FFFFFF"">購買單價</font></td>" _
            & "<td width=""10%"" align=""right""><font color=""#FFFFFF"">小計 </font></td></tr>")

        Dim iCount As Integer = 0
        ' The quantity comes from the posted Q_<ProdId> field, then from the session, then
        ' defaults to 1, and is written back to the session. For example, "2.6" gives Val 2.6,
        ' which CInt rounds to 3, while "abc" gives 0 and falls through to the session value.
        While rs2.Read
            Dim QFieldName = "Q_" & CStr(rs2("ProdId"))
            Dim iQuatity = CInt(Val(Request(QFieldName)))
            If iQuatity <= 0 Then
                iQuatity = CInt(Session(QFieldName))
                If iQuatity <= 0 Then iQuatity = 1
            End If
            Session(QFieldName) = iQuatity
            '訂單詳細資料
            Dim sqlFormat2 As String = "Insert into OrderDetail(OrderNum,ProdId,ProdName,Model,ProdUnit,BuyPrice,pei,fei{0}) values(@OrderNum,@ProdId,@ProdName,@Model,@ProdUnit,@BuyPrice,@pei,@fei{1})"
            Dim params2 As New ArrayList
            params2.Add(New Object() {"@OrderNum", OrderNum})
            params2.Add(New Object() {"@ProdId", rs2("ProdId")})
            params2.Add(New Object() {"@ProdName", rs2("ProdName")})
            params2.Add(New Object() {"@Model", rs2("Model")})
            params2.Add(New Object() {"@ProdUnit", iQuatity})
            params2.Add(New Object() {"@BuyPrice", rs2("PriceList")})
            params2.Add(New Object() {"@pei", recpei})
            params2.Add(New Object() {"@fei", fei})
            ' The UserId column and parameter are added only for a non-empty Name, filling both
            ' format slots at once.
            If Name <> "" Then
                params2.Add(New Object() {"@UserId", Name})
                sqlFormat2 = String.Format(sqlFormat2, ",UserId", ",@UserId")
            End If

            Dim cpno = rs2("ProdId")
            Dim cpname = rs2("ProdName")
            Dim cpmodel = rs2("Model")
            Dim cpp As Object = rs2("PriceList")
            Dim sum As Object = iQuatity * rs2("PriceList")
            ' Even and odd rows alternate background colours; the cell contents are the same in
            ' both branches.
            If iCount Mod 2 = 0 Then
                sndbody.AppendFormat("<tr bgcolor='#E4E4D6'><td align='center'><font color='#333333'>{0}</font></td>" _
            & "<td><font color='#333333'>{1}</font>" _
            & "</td><td align='center'><font color='#333333'>{2}</font></td>" _
            & "<td align='center'><font color='#333333'>{3}</font></td>" _
            & "<td align='right'><font color='#333333'>{4}</font></td>" _
            & "<td align='right'><font color='#333333'>{5}</font></td>" _
            & "</tr>", cpno, cpname, cpmodel, iQuatity, cpp, sum)
            Else
                sndbody.AppendFormat("<tr bgcolor='#F5F5F5'><td align='center'><font color='#333333'>{0}</font></td>" _
         & "<td bgcolor='#F5F5F5'><font color='#333333'>{1}</font></td>" _
         & "<td align='center'><font color='#333333'>{2}</font></td>" _
         & "<td align='center'><font color='#333333'>{3}</font></td>" _
         & "<td align='right'><font color='#333333'>{4}</font></td>" _
         & "<td align='right'><font color='#333333'>{5}</font></td>" _
         & "</tr>", cpno, cpname, cpmodel, iQuatity, cpp, sum)
            End If

            iCount += 1
            ' iTotal is the undiscounted product total, used only for the mail summary.
            iTotal += iQuatity * rs2("PriceList")
            Try
                ' A failure on any single detail row rolls back the header and all earlier detail
                ' rows together.
                ExecuteNonQuery(conn, sqlFormat2, params2, trans)
            Catch ex As Exception
                Response.Write(" 操作訂單詳細訊息表發生錯誤！！")
                trans.Rollback()
                conn.Close()
                rs2.Close()
                rs2 = Nothing
                Exit Sub
            End Try
        End While
        ' userDiscount is on a scale of tenths where 10 means no discount. With iTotal 1000 and
        ' userDiscount 8, the discount amount is 200, and with fei 60 the mailed total is 860,
        ' matching OrderSum from ShoppingCart_Show.
        Dim discountAmount As Decimal = (iTotal * (10 - userDiscount)) / 10
        sndbody.AppendFormat("<TR><TD>&nbsp;</TD><TD>&nbsp;</TD><TD>&nbsp;</TD><TD>&nbsp;</TD><td align=""right"" bgcolor=""#76B5D3""><font color=""#FFFFFF"">運費 :</font></td><td align=""right""><font color=""#666666"">{0} </font></td></TR>", fei)
        sndbody.AppendFormat("<TR><TD>&nbsp;</TD><TD>&nbsp;</TD><TD>&nbsp;</TD><TD>&nbsp;</TD><td align=""right"" bgcolor=""#76B5D3""><font color=""#FFFFFF"">折扣 :</font></td><td align=""right""><font color=""#666666"">{0}</font></td></TR>", discountAmount)
        sndbody.AppendFormat("<TR><TD>&nbsp;</TD><TD>&nbsp;</TD><TD>&nbsp;</TD><TD>&nbsp;</TD><td align=""right"" bgcolor=""#76B5D3""><font color=""#FFFFFF"">總計 :</font></td><td align=""right""><font color=""#CC0000"">{0}</font></td></TR>", (iTotal + fei - discountAmount))
        sndbody.Append("</table></td></tr></table>")
        ' The order is committed before any mail is sent, so later mail errors cannot undo it.
        trans.Commit()
        conn.Close()
        rs2.Close()
        rs2 = Nothing
        ' Clearing the session list makes any repeated checkout exit at the first check. The
        ' per-product Q_ quantities stay in the session.
        Session("ProductList") = ""
        Dim SiteTitle, SiteMemo, SiteMessage As String
        Dim subject, retmailad, retmailname
        Dim chgbody, tmpfile As String
        Dim mybr As StreamReader, mybw As StreamWriter
        SiteTitle = getConfig("Sitename")
        SiteMessage = getConfig("SiteMessage")
        SiteMemo = getConfig("SiteMemo")
        If SiteMessage = "" Then SiteMessage = "無"
        If SiteMemo = "" Then SiteMemo = "無"

        retmailname = Name '客戶名字
        retmailad = UserMail '客戶信箱

        subject = SiteTitle & " 訂單通知"
        chgbody = sndbody.ToString

        ' An editable template under App_Data is used when present. Otherwise the embedded
        ' resource is first copied there, and then the same reader is rewound so ReadToEnd returns
        ' the text again.
        tmpfile = Server.MapPath("App_Data/OrderNotify.txt")
        If Not File.Exists(tmpfile) Then
            Dim myassembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            mybr = New StreamReader(myassembly.GetManifestResourceStream("RainbowCart.res_OrderNotify.txt"), System.Text.Encoding.Default)
            mybw = New StreamWriter(tmpfile, False, System.Text.Encoding.Default)
            mybw.Write(mybr.ReadToEnd)
            mybw.Close()
            mybr.BaseStream.Position = 0
        Else
            mybr = New StreamReader(tmpfile, System.Text.Encoding.Default)
        End If
        Dim mailtxt As String = mybr.ReadToEnd
        mybr.Close()

        ' Each brace is followed by text rather than digits, so the regex engine treats it
        ' literally and the whole placeholder, braces included, is matched.
        mailtxt = Regex.Replace(mailtxt, "{店家訊息}", SiteMessage)
        mailtxt = Regex.Replace(mailtxt, "{注意事項}", SiteMemo)
        mailtxt = Regex.Replace(mailtxt, "{訂購人}", UserName)
        mailtxt = Regex.Replace(mailtxt, "{網站名稱}", SiteTitle)
        mailtxt = Regex.Replace(mailtxt, "{訂單編號}", OrderNum)
        mailtxt = Regex.Replace(mailtxt, "{訂購日期}", String.Format("{0}/{1}/{2}", OrderDate1, OrderDate2, OrderDate3))
        mailtxt = Regex.Replace(mailtxt, "{付款方式}", PayType)
        mailtxt = Regex.Replace(mailtxt, "{配送方式}", recpei)
        mailtxt = Regex.Replace(mailtxt, "{訂單明細}", chgbody)
        mailtxt = Regex.Replace(mailtxt, "{收貨人}", RecUserName)
        mailtxt = Regex.Replace(mailtxt, "{收貨人電話}", RecTEL)
        mailtxt = Regex.Replace(mailtxt, "{收貨人地址}", String.Format("{0} {1}", RecZipCode, RecAddress))
        '將圖片目錄前面補上"客戶端網站"的絕對路徑，否則以客戶端讀取mail來說，圖片會出不來
        mailtxt = Regex.Replace(mailtxt, "{SiteUrl}", Request.Url.Authority)
        ' Request.Url.Authority carries the host and any non-default port, so the link points back
        ' to the server that took the order.
        mailtxt = Regex.Replace(mailtxt, "{客服中心連結}", String.Format("http://{0}/my_msg.aspx", Request.Url.Authority))
        mailtxt = Regex.Replace(mailtxt, "{聯絡電話}", getConfig("Adm_tel"))
        mailtxt = Regex.Replace(mailtxt, "{傳真號碼}", getConfig("Adm_fax"))
        mailtxt = Regex.Replace(mailtxt, "{住址}", getConfig("Adm_addr"))
        mailtxt = Regex.Replace(mailtxt, "{信箱}", getConfig("Adm_mail"))
        '將vbcrlf代換成<br>
        mailtxt = Regex.Replace(mailtxt, vbCrLf, "<br>")

        ' A failed send is swallowed, so the admin copy below is still attempted and the order
        ' stays committed.
        Try
            SendMail(retmailname, retmailad, subject, mailtxt)
        Catch ex As Exception

        End Try
        '發信到系統信
        Try
            ' The admin receives the same subject and body as the customer.
            SendMail(getConfig("Adm_name"), getConfig("Adm_mail"), subject, mailtxt)
        Catch ex As Exception

        End Try
        ' This is reached only when both inserts succeeded; every failure path exits earlier.
        Call messagebox("訂購完成\n感謝您的選購")
    End Sub

    ''' <summary>
    ''' ShoppingCart_Show lists the products in ProductList with their resolved quantities, using
    ''' the same fallback rule as checkout. It appends one DListShoppingCart row per product and
    ''' computes the subtotal, discounted sum and OrderSum. When no product matches, only the
    ''' no-records block is rendered, and userDiscount and OrderSum stay unset.
    ''' </summary>
    Public Sub ShoppingCart_Show()
        Dim bFound, iCount, tsum
        Dim rs As OleDbDataReader
        Dim FormTitle, sUnit, sql, itotal, sSQL2

        sSQL2 = ""
        sUnit = ""
        sql = ""
        FormTitle = ""
        bFound = False
        tsum = 6
        iCount = 0

        SetVar("TransitParams", "")
        SetVar("FormParams", "")
        sSQL2 = ""
        sUnit = ""
        If ProductList <> "" Then
            sql = "select * from ProdMain where ProdId in (" & ProductList & ") order by ProdId"
        Else
            ' This query matches no product unless a row has a null ProdId, so it normally leads
            ' to the no-records branch.
            sql = "select top 1 * from ProdMain where ProdId is null"
        End If
        sql = sql & sSQL2 & sUnit

        SetVar("FormTitle", FormTitle)

        rs = ExecuteReader(sql)
        If Not rs.HasRows Then
            rs.Close()
            rs = Nothing
            SetVar("DListShoppingCart", "")
            Parse("ShoppingCartNoRecords", False)
            Parse("FormShoppingCart", False)
            Exit Sub
        Else
            ' The discount is read only when there are rows to show, using the same tenths scale
            ' that checkout relies on.
            userDiscount = GetUserDiscount(Session("estore_userid"))

            tsum = 1000
            iCount = 0
            While rs.Read
                Dim QFieldName = "Q_" & CStr(rs("ProdId"))
                Dim iQuatity = CInt(Val(Request(QFieldName)))
                If iQuatity <= 0 Then
                    iQuatity = CInt(Session(QFieldName))
                    If iQuatity <= 0 Then iQuatity = 1
                End If
                Session(QFieldName) = iQuatity
                ' itotal starts unset and takes a numeric value on the first addition. CSng means
                ' this sum uses single precision, whereas checkout's mail table uses Decimal.
                itotal = itotal + (CSng(rs("PriceList")) * iQuatity)

                Dim cpno, cpname, cpmodel, cpp
                cpno = GetValue(rs, "ProdId")
                cpname = GetValue(rs, "ProdName")
                cpmodel = GetValue(rs, "Model")
                cpp = GetValue(rs, "PriceList")

                '非results模式新增資料所需設定，產品清單區間變數
                SetVar("ShoppingCartIndex", iCount)
                SetVar("ShoppingCartProdId", cpno)
                SetVar("ShoppingCartProdName", cpname)
                SetVar("ShoppingCartModel", cpmodel)
                SetVar("ShoppingCartPriceList", FormatNumber(cpp, AppHelper.NumberDecimal))
                SetVar("ShoppingCartQuatity", iQuatity)
                SetVar("ShoppingCartSubSum", FormatNumber(CSng(cpp) * iQuatity, AppHelper.NumberDecimal))
                ' Passing True appends each parsed row to DListShoppingCart rather than replacing
                ' the previous one.
                Parse("DListShoppingCart", True)
                iCount = iCount + 1
            End While
            Dim Sum1, SumA

            ' With itotal 1000, userDiscount 8 and CarriageCost 60, SumA is built from 800 and
            ' OrderSum from 860. Both are formatted strings, and OrderSum is parsed back with CDec
            ' in checkout.
            Sum1 = FormatNumber(itotal, AppHelper.NumberDecimal)
            SumA = FormatNumber((itotal * userDiscount / 10), AppHelper.NumberDecimal)
            OrderSum = FormatNumber(SumA + CarriageCost, AppHelper.NumberDecimal)
            ' A value of exactly 10 shows the no-discount label; any other value is shown as a
            ' number of tenths.
            If userDiscount = 10 Then
                SetVar("userkk", "無折扣")
            Else
                SetVar("userkk", FormatNumber(userDiscount, AppHelper.DiscountDecimal)) '顯示折數
            End If
            SetVar("Sum1", Sum1)
            SetVar("Sum2", SumA)
            SetVar("OrderSum", OrderSum)

            SetVar("ShoppingCartNoRecords", "")
            Parse("FormShoppingCart", False)
            rs.Close()
            rs = Nothing
        End If
    End Sub

End Class
