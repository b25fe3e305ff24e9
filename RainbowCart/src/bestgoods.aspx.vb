Imports System.Data.OleDb

Public Class bestgoods
    Inherits RainbowCartBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("bestgoods")
        '右邊欄---------最新上架-------'
        Dim rs As OleDbDataReader

        Dim iPage, iPageTotal As Integer

        ' Base filter is online products with remark '1'. It is reused inside the subquery below
        ' before being wrapped with "where".
        Dim prodclexp As Object = " online=true and remark='1' "
        Dim fldexp As Object = ""

        Dim rowsexp As Object = ""
        Dim orderexp As Object = " order by AddDate desc,ProdNum "
        Dim withrecrdsexp As Object = False
        Dim counterexp As Object = 0
        Dim sizeexp As Object = 6 '每页显示条数
        Dim AllCount As Integer = CInt(DLookUp("ProdMain", "count(1)", prodclexp))

        ' The division result is rounded by CLng and then corrected upward. With 14 rows: 14/6 =
        ' 2.33 rounds to 2, and 2*6 = 12 < 14 gives 3 pages. With 15 rows: 2.5 rounds to 2, which
        ' is likewise raised to 3.
        iPageTotal = CLng(AllCount / sizeexp)
        If (iPageTotal * sizeexp < AllCount) Then iPageTotal = iPageTotal + 1

        ' Prefixing "0" makes a missing parameter parse as 0, which becomes page 1; "5" becomes
        ' "05", which is 5. Non-numeric input throws.
        iPage = CInt(String.Format("0{0}", GetParam("iPage")))

        If iPage = 0 Then iPage = 1
        If iPage > 1 Then
            ' Later pages skip earlier rows by excluding the ProdNum values of the top
            ' size*(iPage-1) rows in the same order. For page 3, the first 12 are excluded and the
            ' next 6 are taken.
            prodclexp = " where " & prodclexp & " And ProdNum not in (Select top " & sizeexp * (iPage - 1) & " ProdNum From ProdMain Where " & prodclexp & orderexp & ")"
        Else
            prodclexp = " where " & prodclexp
        End If

        fldexp = "select top " & sizeexp & " *" & " from ProdMain "
        fldexp = fldexp & prodclexp & orderexp


        rs = ExecuteReader(fldexp)
        If rs.HasRows = False Then
            rs.Close()
            rs = Nothing
            SetVar("DListProdNew", "")
            Parse("ProdNewNoRecords", False)
            Parse("FormProdNew", False)
            Exit Sub
        End If
        sizeexp = 6
        counterexp = 0
        ' The counter also caps the loop at 6 rows. It is the index passed to ParseList for
        ' layout.
        While rs.Read() And counterexp < sizeexp
            Dim rowprodid As Object = GetValue(rs, "ProdId")
            Dim rowimgprev As Object = GetValue(rs, "ImgPrev")
            Dim rowimgprevwidth As Object = GetValue(rs, "ImgPrevWidth")
            Dim rowimgprevheight As Object = GetValue(rs, "ImgPrevHeight")
            Dim rowprodname As Object = GetValue(rs, "ProdName")
            Dim rowproddisc As Object = GetValue(rs, "ProdDisc")
            Dim rowmemospec As Object = GetValue(rs, "MemoSpec")
            Dim rowpricelist As Object = GetValue(rs, "PriceList")
            ' Zero price or zero stock sets Display to hidden and adds the sold-out text.
            If (CInt(rowpricelist) = 0 Or CInt(GetValue(rs, "Quantity")) = 0) Then
                SetVar("Display", "style='display:none'")
                SetVar("Display2", "已售完")
            Else
                SetVar("Display", "")
                SetVar("Display2", "")
            End If
            If CInt(rowpricelist) = 0 Then
                ' After that test, a zero price is shown as text instead of the number.
                rowpricelist = "售價未定"
            End If
            Dim rowpricecost As Object = GetValue(rs, "PriceOrigin")
            Dim rowclicktimes As Object = GetValue(rs, "ClickTimes")
            Dim rowprodnum2 As Object = ToSQL(CStr(GetValue(rs, "ProdNum")), "Number")
            Dim rowlarcode2 As Object = ToSQL(CStr(GetValue(rs, "LarCode")), "Text")

            SetVar("ProdNewIndex", counterexp)
            SetVar("ProdNewProdId", rowprodid)
            SetVar("ProdNewImgPrev", rowimgprev)
            SetVar("ProdNewImgPrevWidth", rowimgprevwidth)
            SetVar("ProdNewImgPrevHeight", rowimgprevheight)
            SetVar("ProdNewProdName", rowprodname)
            SetVar("ProdNewMemoSpec", rowmemospec)
            SetVar("ProdNewProdDisc", rowproddisc)

            SetVar("ProdNewPriceList", rowpricelist)

            SetVar("ProdNewPriceOrigin", rowpricecost)
            SetVar("ProdNewClickTimes", rowclicktimes)


            ParseList("DListProdNew", "<TR>", "</TR>", counterexp, 3)
            counterexp = counterexp + 1
        End While
        rs.Close()
        rs = Nothing

        ' These are not clamped: page 1 gives PrevPage 0 and the last page gives NextPage beyond
        ' the total. Only the boundary markers below flag those cases.
        SetVar("PrevPage", iPage - 1)
        SetVar("NextPage", iPage + 1)


        If iPage = 1 Then
            SetVar("NavigatorFirstPage", "_")
        End If

        If iPage = iPageTotal Then
            SetVar("NavigatorLastPage", "_")
        End If

        Dim CurrentPage, DropdownCurrentPage As String

        CurrentPage = ""
        DropdownCurrentPage = ""
        ' Builds the page list and dropdown together: the current page is plain text and the
        ' selected option, and every other page links with ?iPage=n.
        For i As Integer = 1 To iPageTotal
            If i = iPage Then
                CurrentPage = CurrentPage & i & "&nbsp;&nbsp;  "
                DropdownCurrentPage = DropdownCurrentPage & "<option value='" & i & "' selected>" & i
            Else
                CurrentPage = CurrentPage & "<a href=""?iPage=" & i & """>" & i & "</a>　"
                DropdownCurrentPage = DropdownCurrentPage & "<option value='" & i & "'>" & i
            End If
        Next

        SetVar("CurrentPage", CurrentPage) '當前頁次
        SetVar("DropdownCurrentPage", DropdownCurrentPage)
        SetVar("ProdNewNoRecords", "")
        Parse("FormProdNew", False)
    End Sub


End Class
