''' <summary>
''' Manages the news table: it deletes posted items, or sets them online or offline, then lists them
''' ten per page, newest PubDate first. Page_Load acts on at most one of the btnDelete, btnOnline
''' and btnOffline parameters, checked in that order, and then always calls ReBindDataGrid, so the
''' list reflects the change. Delete and SetOnline both read the posted id field and reduce it
''' through ToIdList to a comma-separated list of integers for an IN clause. The listing fills the
''' DListNews and FormNews template blocks. CheckSecurity passes the flag name news to CheckFlag.
''' </summary>
Public Class admin_news
    Inherits RainbowCartAdminBaseForm
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此處放置初始化頁的使用者程式碼
        Me.InitBaseForm("admin_news")

        If Me.GetParam("btnDelete") <> "" Then
            Delete()
        ElseIf Me.GetParam("btnOnline") <> "" Then
            SetOnline(True)
        ElseIf Me.GetParam("btnOffline") <> "" Then
            SetOnline(False)
        End If

        ReBindDataGrid()
    End Sub
    Sub SetOnline(ByVal status)
        ' The posted id field can hold several values separated by commas, such as from checkboxes
        ' that share one name. If it is empty, or ToIdList keeps no valid number, nothing is
        ' executed.
        Dim id = Replace(Request.Form("id"), "'", "")
        If id = "" Then Exit Sub
        id = ToIdList(id)
        If id = "" Then Exit Sub

        ' The Boolean status is joined into the SQL as its string form, True or False.
        Me.ExecuteNonQuery("Update news set online=" & status & " where NewsID in (" & id & ")")
    End Sub
    Sub Delete()
        Dim id = Replace(Request.Form("id"), "'", "")
        If id = "" Then Exit Sub
        id = ToIdList(id)
        If id = "" Then Exit Sub

        Me.ExecuteNonQuery("delete from news where NewsID in (" & id & ")")
    End Sub

    ''' <summary>
    ''' Keeps only the parts that parse as Long after trimming and writes each back in canonical
    ''' form. For example, "3, x,07" becomes "3,7". If no part parses, the result is an empty
    ''' string, and the callers then return.
    ''' </summary>
    Private Function ToIdList(ByVal ids As String) As String
        Dim list As New List(Of String)
        For Each part As String In ids.Split(","c)
            Dim value As Long = 0
            If Long.TryParse(Trim(part), value) Then list.Add(CStr(value))
        Next
        Return String.Join(",", list)
    End Function

    Sub ReBindDataGrid()
        Dim sWhere = " Where NewsID is not null ", RecordSet As System.Data.OleDb.OleDbDataReader

        'Set Page Properties
        Dim sSort = " order by PubDate desc,NewsID "
        Dim sql = ""



        Dim i = 0, iPageSize = 10
        Dim iTotalRecords, iTotalPages
        Dim iPage As Integer


        'Get Total Records
        iTotalRecords = Me.DLookUp("news", "count(1)", "NewsID is not null")
        ' Page count is a ceiling: 35 rows gives 3.5, which rounds to even 4, and 40 is not < 35,
        ' so it stays 4. 31 rows gives 3.1, which becomes 3, and 30 < 31 adds one, for 4.
        iTotalPages = CLng(iTotalRecords / iPageSize)
        If iTotalPages * iPageSize < iTotalRecords Then iTotalPages += 1

        'Get Current Page
        iPage = CInt(String.Format("0{0}", Me.GetParam("iPage")))
        If iPage = 0 Then iPage = 1

        'Set Other Template Variable
        Me.SetVar("iTotalCount", iTotalRecords)
        Me.SetVar("iPageCount", iTotalPages)
        Me.SetVar("iPage", iPage)

        If iPage > 1 Then
            ' Paging works by excluding the first iPageSize*(iPage-1) NewsIDs under the same where
            ' and sort. Page 2 therefore skips 10 rows and takes the next 10.
            sWhere = sWhere & " And NewsID not in (Select top " & iPageSize * (iPage - 1) & " NewsID From news " & sWhere & sSort & ")"
        End If
        sql = "select top " & iPageSize & " * from news "
        sql = sql & sWhere & sSort

        RecordSet = Me.ExecuteReader(sql)

        If Not RecordSet.HasRows Then
            RecordSet.Close()
            RecordSet = Nothing
            Me.SetVar("DListNews", "")  '清空樣板內容
            Me.Parse("NewsNoRecords", False)
            Me.Parse("FormNews", False)
            Exit Sub
        End If
        '-------------------------------------------------------------
        '開始取資料 顯示資料 每次最多取iPageSize筆
        i = 0
        While RecordSet.Read() And i < iPageSize
            'Get Table Field Value
            Dim NewsID, NewsTitle, PubDate, OffDate, Online
            NewsID = Me.GetValue(RecordSet, "NewsID")
            NewsTitle = Me.GetValue(RecordSet, "NewsTitle")
            PubDate = Me.GetValue(RecordSet, "PubDate")
            OffDate = Me.GetValue(RecordSet, "OffDate")
            Online = Me.GetValue(RecordSet, "Online")

            Me.SetVar("NewsID", NewsID)
            Me.SetVar("NewsTitle", NewsTitle)
            Me.SetVar("PubDate", PubDate)
            Me.SetVar("OffDate", OffDate)
            ' Online is shown as one of two fixed text labels, depending on whether the stored
            ' value is true.
            Me.SetVar("Online", iif(Online, "發布中", "已下架"))

            '另外提供計數

            Dim iCounter
            ' Row number is continuous across pages: page 3 with i=2 gives 23, and single digits
            ' get a leading zero.
            iCounter = (iPage - 1) * iPageSize + i + 1
            If iCounter < 10 Then
                Me.SetVar("iCounter", "0" & iCounter)
            Else
                Me.SetVar("iCounter", iCounter)
            End If

            Me.Parse("DListNews", True)
            '--------------------------

            i += 1

        End While
        RecordSet.Close()
        RecordSet = Nothing
        '--------------------------------------

        'Next Page
        Me.SetVar("PrevPage", iPage - 1)
        Me.SetVar("NextPage", iPage + 1)

        'First Page
        If iPage = 1 Then
            Me.SetVar("NavigatorFirstPage", "_")
        End If
        'Last Page
        If iPage = iTotalPages Then
            Me.SetVar("NavigatorLastPage", "_")
        End If
        'Set Current Page
        Dim sPageJoin, sPageDropDown As String
        sPageJoin = ""
        sPageDropDown = ""
        For iPageNo As Integer = 1 To iTotalPages
            If iPageNo = iPage Then
                sPageJoin += CStr(iPageNo) & "&nbsp;&nbsp;  "
                sPageDropDown += "<option value='" & iPageNo & "' selected>" & iPageNo
            Else
                sPageJoin += "<a href=""?iPage=" & iPageNo & """>" & iPageNo & "</a>　"
                sPageDropDown += "<option value='" & iPageNo & "'>" & iPageNo
            End If
        Next
        Me.SetVar("CurrentPage", sPageJoin)
        Me.SetVar("DropdownCurrentPage", sPageDropDown)
        Me.SetVar("NewsNoRecords", "")
        Me.Parse("FormNews", False)
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("news")
    End Sub
End Class
