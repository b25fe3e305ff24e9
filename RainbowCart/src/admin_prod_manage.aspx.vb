' Runs the product administration list. Page_Load first applies any bulk action (delete, put
' online or take offline) to the checked product numbers, then fills the major-category filter and
' draws one page of products. ReBindDataGrid builds its filter on a search post and keeps it in
' Session, so later page links, which carry only iPage, reuse it. It counts the matching rows to
' size the pager and fetches each page by skipping the rows of earlier pages.
Option Strict Off
Option Explicit On 

Public Class admin_prod_manage
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在這裡放置使用者程式碼以初始化網頁
        InitBaseForm("admin_prod_manage")
        If GetParam("btnDelete") <> "" Then
            proddel()
        ElseIf GetParam("btnOnline") <> "" Then
            prodstatuschange(True)
        ElseIf GetParam("btnOffline") <> "" Then
            prodstatuschange(False)
        End If

        ReBindLarCode()
        ReBindDataGrid()
    End Sub

    Sub ReBindLarCode()
        Dim dr As OleDb.OleDbDataReader

        dr = ExecuteReader("select Distinct LarCode,LarSeq from ProdClass order by LarSeq")

        While dr.Read()
            SetVar("DLarCode", GetValue(dr, "LarCode"))
            Parse("DListLarCode", True)
        End While
        dr.Close()
        dr = Nothing
    End Sub

    Sub proddel()
        ' ToIdList reduces the posted checkbox values to plain numbers, so an empty or all-invalid
        ' selection deletes nothing.
        Dim IdList = ToIdList(Request.Form("id"))
        If IdList <> "" Then
            ExecuteNonQuery("delete from ProdMain where ProdNum in (" & IdList & ")")
        End If
    End Sub

    Sub prodstatuschange(ByVal status)
        Dim IdList = ToIdList(Request.Form("id"))
        If IdList <> "" Then
            Dim arr As New ArrayList
            arr.Add(New Object() {"@Online", status})
            ' The status goes in as a parameter, while the id list, already reduced to digits and
            ' commas, is spliced into the IN clause.
            ExecuteNonQuery("Update ProdMain Set Online=@Online where ProdNum in (" & IdList & ")", arr)
        End If
    End Sub

    '只保留數字編號，組成以逗號分隔的清單
    Private Function ToIdList(ByVal raw As String) As String
        Dim ids As New List(Of String)
        If raw Is Nothing Then Return ""
        ' Each comma-separated piece is trimmed and kept only if it parses as a Long; for example,
        ' "3, x,7" yields "3,7". Nothing, or no valid piece, gives an empty string.
        For Each part As String In raw.Split(","c)
            Dim id As Long
            If Long.TryParse(Trim(part), id) Then ids.Add(id.ToString())
        Next
        Return String.Join(",", ids.ToArray())
    End Function

    Sub ReBindDataGrid()
        Dim condition = " Where ProdNum is not null "
        Dim orderbystr = " order by AddDate desc,ProdNum desc,ClickTimes desc "
        Dim sql = ""
        Dim sSearch = ""
        Dim isSearch = False
        Dim BindLine = 10
        Dim i
        i = 0
        If GetParam("btnSearch") <> "" Then
            Dim online = GetParam("online")
            Dim LarCode = GetParam("LarCode")
            Dim keyword = GetParam("Keyword")
            ' The filter accepts a number or the words True or False in any case; any other value
            ' adds no online filter.
            If online <> "" Then
                Dim onlineValue As Long
                If Long.TryParse(online, onlineValue) Then
                    sSearch = sSearch & " and online = " & onlineValue
                ElseIf String.Compare(online, "True", True) = 0 OrElse String.Compare(online, "False", True) = 0 Then
                    sSearch = sSearch & " and online = " & online
                End If
            End If

            If LarCode <> "" Then
                ' Both text filters are substring matches, and the keyword is tried against name,
                ' description and spec together.
                sSearch = sSearch & " and LarCode like " & ToSQL("%" & LarCode & "%", "Text")
            End If
            If keyword <> "" Then
                sSearch = sSearch & " and ( ProdName like " & ToSQL("%" & keyword & "%", "Text") & " or ProdDisc like " & ToSQL("%" & keyword & "%", "Text") & " or MemoSpec like " & ToSQL("%" & keyword & "%", "Text") & " ) "
            End If
            ' The filter is stored only on a search post. Other requests reuse the last stored
            ' one, so it stays in effect until a new search replaces it.
            Session("admin_prodmain_sSearch") = sSearch
        End If
        condition = condition & Session("admin_prodmain_sSearch")

        Dim totalcount, totalpage
        totalcount = DLookUp("ProdMain", "count(1)", "ProdNum is not null" & Session("admin_prodmain_sSearch"))

        ' CLng rounds to the nearest whole number, with halves going to even, so the count can
        ' land one short, which the check corrects. For example, 23 rows give 2.3, which becomes
        ' 2, and 20 < 23 raises it to 3; 26 rows give 3 directly.
        totalpage = CLng(totalcount / BindLine)
        If totalpage * BindLine < totalcount Then
            totalpage = totalpage + 1
        End If

        ' Prefixing "0" turns a missing iPage into 0, which then becomes page 1; "3" reads as 03,
        ' which is 3.
        Dim iPage As Integer = CInt(String.Format("0{0}", GetParam("iPage")))

        If iPage = 0 Then
            iPage = 1
        End If

        SetVar("iTotalCount", totalcount)
        SetVar("iPageCount", totalpage)
        SetVar("iPage", iPage)

        SetVar("Today", Today)
        SetVar("Yesterday", DateAdd(DateInterval.Day, -1, Today))

        If iPage > 1 Then
            ' Later pages skip the rows of earlier pages. Page 3 with 10 rows per page excludes
            ' the top 20 under the same filter and order.
            condition = condition & " And ProdNum not in (Select top " & BindLine * (iPage - 1) & " ProdNum From ProdMain " & condition & orderbystr & ")"
        End If

        sql = "select top " & BindLine & " * from ProdMain "
        sql = sql & condition & orderbystr

        Dim dr As OleDb.OleDbDataReader
        dr = ExecuteReader(sql)

        If Not dr.HasRows Then
            '查詢資料錶中是否有記錄
            dr.Close()
            dr = Nothing
            SetVar("DListProdMain", "")
            Parse("ProdMainNoRecords", False)
            Parse("FormProdMain", False)
            Exit Sub
        End If

        i = 0
        ' The counter caps the page at BindLine rows.
        While dr.Read() And i < BindLine

            Dim ProdNum, ProdId, ProdName, Model, LarCode, MidCode, AddDate
            ProdNum = GetValue(dr, "ProdNum")
            ProdId = GetValue(dr, "ProdId")
            ProdName = GetValue(dr, "ProdName")
            Model = GetValue(dr, "Model")
            LarCode = GetValue(dr, "LarCode")
            MidCode = GetValue(dr, "MidCode")
            AddDate = GetValue(dr, "AddDate")

            SetVar("ProdNum", ProdNum)
            SetVar("ProdId", ProdId)
            SetVar("ProdName", ProdName)
            SetVar("Model", Model)
            SetVar("LarCode", LarCode)
            SetVar("MidCode", MidCode)
            SetVar("AddDate", AddDate)

            Parse("DListProdMain", True)
            i = i + 1
        End While

        dr.Close()
        dr = Nothing

        SetVar("PrevPage", iPage - 1)
        SetVar("NextPage", iPage + 1)
        ' The "_" markers flag the first and last page for the navigator template.
        If iPage = 1 Then
            SetVar("NavigatorFirstPage", "_")
        End If
        If iPage = totalpage Then
            SetVar("NavigatorLastPage", "_")
        End If

        Dim CurrentPage As String = ""
        Dim DropdownCurrentPage As String = ""

        ' Builds both forms of pager: plain text for the current page and links for the others,
        ' plus dropdown options with the current page selected.
        For pageNo As Integer = 1 To totalpage
            If pageNo = iPage Then
                CurrentPage = CurrentPage & pageNo & "&nbsp;&nbsp;  "
                DropdownCurrentPage = DropdownCurrentPage & "<option value='" & pageNo & "' selected>" & pageNo
            Else
                CurrentPage = CurrentPage & "<a href=""?iPage=" & pageNo & """>" & pageNo & "</a>　"
                DropdownCurrentPage = DropdownCurrentPage & "<option value='" & pageNo & "'>" & pageNo
            End If
        Next pageNo

        SetVar("CurrentPage", CurrentPage)
        SetVar("DropdownCurrentPage", DropdownCurrentPage)

        SetVar("ProdMainNoRecords", "")
        Parse("FormProdMain", False)

    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("product")
    End Sub
End Class
