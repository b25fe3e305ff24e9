''' <summary>
''' Lists the hand rows whose name equals the fixed administrator literal, ten per page with the
''' newest riqi first, and can delete rows before listing. Page_Load runs Delete when a del
''' parameter is present, then always rebuilds the list, so a deletion shows up in the same
''' response. ReBindDataGrid fills template variables with SetVar and renders blocks with Parse:
''' each row is appended to DListMessage, and FormMessage is parsed last. CheckSecurity passes the
''' flag name message to CheckFlag.
''' </summary>
Public Class admin_message
    Inherits RainbowCartAdminBaseForm
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此處放置初始化頁的使用者程式碼
        Me.InitBaseForm("admin_message")
        Dim del
        del = Me.GetParam("del")

        If del <> "" Then
            Delete(del)
        End If

        ReBindDataGrid()
    End Sub
    Sub Delete(ByVal del)
        Dim sql
        ' 'all' empties the whole hand table, not just the administrator rows listed below. 'week'
        ' removes rows whose riqi is earlier than seven days before today, with the date placed in
        ' a #...# literal. Any other value is handled as one numeric ID through ToSQL.
        If del = "all" Then
            sql = "delete from hand"
        ElseIf del = "week" Then
            sql = "delete from hand where riqi<#" & DateAdd(DateInterval.Day, -7, Today) & "#"
        Else
            sql = "delete from hand where ID=" & Me.ToSQL(del, "Number")
        End If
        Me.ExecuteNonQuery(sql)
    End Sub

    Sub ReBindDataGrid()
        Dim sWhere = " Where name='管理員' ", RecordSet As System.Data.OleDb.OleDbDataReader

        'Set Page Properties
        Dim sSort = " order by riqi desc,ID "
        Dim sql = ""



        Dim i = 0, iPageSize = 10
        Dim iTotalRecords, iTotalPages
        Dim iPage As Integer


        'Get Total Records
        iTotalRecords = Me.DLookUp("hand", "count(1)", "name='管理員'")
        ' CLng rounds to the nearest integer and sends halves to the even number, so the next line
        ' adds a page when rounding went down. For example, 21 rows gives 2.1, which becomes 2; 20
        ' < 21, so there are 3 pages. 26 rows gives 2.6, which becomes 3, and nothing is added.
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
            ' Later pages skip rows by leaving out the first iPageSize*(iPage-1) IDs under the
            ' same filter and sort. On page 3, the subquery drops the top 20 IDs and the outer
            ' query takes the next 10.
            sWhere = sWhere & " And ID not in (Select top " & iPageSize * (iPage - 1) & " ID From hand " & sWhere & sSort & ")"
        End If
        sql = "select top " & iPageSize & " * from hand "
        sql = sql & sWhere & sSort

        RecordSet = Me.ExecuteReader(sql)

        ' With no rows, only the empty-list block and the form are rendered, and the method
        ' returns before any page navigation variables are set.
        If Not RecordSet.HasRows Then
            RecordSet.Close()
            RecordSet = Nothing
            Me.SetVar("DListMessage", "")  '清空樣板內容
            Me.Parse("MessageNoRecords", False)
            Me.Parse("FormMessage", False)
            Exit Sub
        End If
        '-------------------------------------------------------------
        '開始取資料 顯示資料 每次最多取iPageSize筆
        i = 0
        While RecordSet.Read() And i < iPageSize
            'Get Table Field Value
            Dim MessageID, MessageName, MessageNeirong, MessageRiqi, MessageIsnew, MessageFname
            MessageID = Me.GetValue(RecordSet, "ID")
            MessageName = Me.GetValue(RecordSet, "Name")
            MessageNeirong = Me.GetValue(RecordSet, "Neirong")
            MessageRiqi = Me.GetValue(RecordSet, "Riqi")
            MessageIsnew = Me.GetValue(RecordSet, "Isnew")
            MessageFname = Me.GetValue(RecordSet, "Fname")


            Me.SetVar("MessageID", MessageID)
            Me.SetVar("MessageName", MessageName)
            Me.SetVar("MessageNeirong", MessageNeirong)
            Me.SetVar("MessageRiqi", MessageRiqi)
            Me.SetVar("MessageIsnew", MessageIsnew)
            Me.SetVar("MessageFname", MessageFname)

            '另外提供計數

            Dim iCounter
            ' This number runs on across pages: page 2 with i=0 gives 11. Values below 10 get a
            ' leading zero, so page 1 with i=4 shows 05.
            iCounter = (iPage - 1) * iPageSize + i + 1
            If iCounter < 10 Then
                Me.SetVar("iCounter", "0" & iCounter)
            Else
                Me.SetVar("iCounter", iCounter)
            End If

            Me.Parse("DListMessage", True)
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
        ' Builds a link list and dropdown options for pages 1 through iTotalPages. The current
        ' page is plain text in the list and marked selected in the dropdown.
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
        Me.SetVar("MessageNoRecords", "")
        Me.Parse("FormMessage", False)
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("message")
    End Sub
End Class
