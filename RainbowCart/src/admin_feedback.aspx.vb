Imports System
Imports System.Web
Imports System.Web.mail
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.text.regularexpressions

Public Class admin_feedback
    Inherits RainbowCartAdminBaseForm

    ''' <summary>
    ''' Initializes the base form, then runs the soft delete when btnDelete was posted, so the list
    ''' built by ReBindDataGrid on the same request already leaves out the rows just marked.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此放置使用者程式碼以初始化網頁
        InitBaseForm("admin_feedback")

        If GetParam("btnDelete") <> "" Then
            feedbackdel()
        End If
        ReBindDataGrid()

    End Sub

    ''' <summary>
    ''' Marks feedback rows as deleted by setting del=true instead of removing them. ReBindDataGrid
    ''' only reads rows with del=false, so marked rows drop out of the list.
    ''' </summary>
    Sub feedbackdel()
        dim id
		' Apostrophes are stripped from the posted id list first. An empty result exits without
		' touching the database.
		id=replace(request.Form("id"),"'","")
        If id = "" Then Exit Sub
        ' Accepts only whole numbers separated by commas, with optional whitespace. For example,
        ' "3, 17,42" passes, while "3;4" or "3,,4" exits, so the IN clause only ever receives a
        ' list of digits.
        If Not Regex.IsMatch(CStr(id), "^\s*\d+(\s*,\s*\d+)*\s*$") Then Exit Sub
        ExecuteNonQuery("Update Feedback Set del=true where id in (" & id & ")")
    End Sub

    ''' <summary>
    ''' Builds one page of up to ten non-deleted feedback rows, newest PostDate first with ID
    ''' breaking ties. It also sets the page count and builds both the numbered-link and the
    ''' dropdown navigators.
    ''' </summary>
    Sub ReBindDataGrid()
        Dim strWhere As String = " Where del=false "
        Dim strOrder As String = " order by PostDate desc,ID "
        Dim strSQL As String = ""
        Dim iPageCount As Long
        Dim iCurrentPage As Integer
        Dim iPageSize As Long = 10
        Dim iRecordCount As Long = 0
        Dim iTotalCount = DLookUp("Feedback", "count(1)", "del=false")
        ' The count is divided and then rounded up when rows are left over. For 23 rows, 2.3
        ' becomes 2 through CLng, and since 2*10 < 23 it becomes 3. For 27 rows, CLng already
        ' rounds to 3, so no increment happens.
        iPageCount = CLng(iTotalCount / iPageSize)
        If (iPageCount * iPageSize < iTotalCount) Then iPageCount = iPageCount + 1

        ' NumberStyles.None makes any sign, space or separator fail the parse, which leaves 0; the
        ' next line then turns 0 into page 1.
        Integer.TryParse(GetParam("iPage"), Globalization.NumberStyles.None, Nothing, iCurrentPage)
        If iCurrentPage = 0 Then iCurrentPage = 1

        SetVar("iTotalCount", iTotalCount)
        SetVar("iPageCount", iPageCount)
        SetVar("iPage", iCurrentPage)

        ' Later pages skip earlier rows with a nested TOP query that uses the same filter and
        ' order. For page 3, the subquery excludes the first 20 IDs and the outer TOP 10 returns
        ' the next ten.
        If iCurrentPage > 1 Then
            strWhere = strWhere & " And ID not in (Select top " & iPageSize * (iCurrentPage - 1) & " ID From Feedback " & strWhere & strOrder & ")"
        End If

        strSQL = "select top " & iPageSize & " * from Feedback " & strWhere & strOrder

        Dim dataFeedback As OleDbDataReader = ExecuteReader(strSQL)

        ' When the page has no rows, the reader is closed, an empty list plus the no-records block
        ' and form are parsed, and the navigation variables are never set.
        If Not dataFeedback.HasRows Then
            dataFeedback.close()
            dataFeedback = Nothing

            SetVar("DListFeedback", "")
            Parse("FeedbackNoRecords", False)
            Parse("FormFeedback", False)

            Exit Sub
        End If

        Dim iCounter
        iRecordCount = 0
        ' Output is capped at iPageSize rows by the counter, in addition to the TOP limit in the
        ' query.
        While dataFeedback.Read() And iRecordCount < iPageSize
            Dim FeedbackID = GetValue(dataFeedback, "ID")
            Dim FeedbackUserName = GetValue(dataFeedback, "UserName")
            ' The Online flag maps to 公開 or 隱藏. A null ReplayDate marks the row as unanswered
            ' (class j1); otherwise it is answered (class g1).
            Dim FeedbackOnline = iif(dataFeedback("Online"), "公開", "隱藏")
            Dim FeedbackComments = setlen(CStr(GetValue(dataFeedback, "Comments")), 15)
            Dim FeedbackPostdate = GetValue(dataFeedback, "Postdate")
            Dim FeedbackIsReplay = iif(IsNull(dataFeedback("ReplayDate")), "<span class=""j1"">尚未回覆</span>", "<span class=""g1"">已回覆</span>")
            Dim FeedbackReplayDate = GetValue(dataFeedback, "ReplayDate")

            SetVar("FeedbackID", FeedbackID)
            SetVar("FeedbackUserName", FeedbackUserName)
            SetVar("FeedbackOnline", FeedbackOnline)
            SetVar("FeedbackComments", FeedbackComments)
            SetVar("FeedbackPostdate", FeedbackPostdate)
            SetVar("FeedbackIsReplay", FeedbackIsReplay)
            SetVar("FeedbackReplayDate", FeedbackReplayDate)
            ' Row numbers run across pages. On page 2 the first row is (2-1)*10+0+1 = 11. Values
            ' below 10 get a leading zero, so page 1 shows 01 to 09 and then 10.
            iCounter = ((iCurrentPage - 1) * iPageSize) + iRecordCount + 1
            If iCounter < 10 Then
                SetVar("iCounter", "0" & iCounter)
            Else
                SetVar("iCounter", iCounter)
            End If
            Parse("DListFeedback", True)

            iRecordCount += 1
        End While

        dataFeedback.Close()
        dataFeedback = Nothing

        ' Prev and Next are plain arithmetic, so page 1 yields PrevPage 0. The first and last
        ' pages instead set NavigatorFirstPage or NavigatorLastPage to an underscore.
        SetVar("PrevPage", iCurrentPage - 1)
        SetVar("NextPage", iCurrentPage + 1)

        If iCurrentPage = 1 Then SetVar("NavigatorFirstPage", "_")

        If iCurrentPage = iPageCount Then SetVar("NavigatorLastPage", "_")

        Dim strCurrentPage As String = ""
        Dim strDropdownCurrentPage As String = ""
        Dim iCount As Integer
        ' One pass builds both navigators. The current page appears as plain text in the link list
        ' and as the selected option in the dropdown; every other page links through ?iPage=n.
        For iCount = 1 To iPageCount
            If iCount = iCurrentPage Then
                strCurrentPage = strCurrentPage & iCount & "&nbsp;&nbsp;  "
                strDropdownCurrentPage += "<option value='" & iCount & "' selected>" & iCount
            Else
                strCurrentPage = strCurrentPage & "<a href=""?iPage=" & iCount & """>" & iCount & "</a>　"
                strDropdownCurrentPage += "<option value='" & iCount & "'>" & iCount
            End If
        Next

        SetVar("CurrentPage", strCurrentPage)
        SetVar("DropdownCurrentPage", strDropdownCurrentPage)
        SetVar("FeedbackNoRecords", "")
        Parse("FormFeedback", False)

    End Sub

    ''' <summary>
    ''' Passes the "message" flag, the same one used by the feedback detail page and admin_hand.
    ''' </summary>
    Protected Overrides Sub CheckSecurity()

        CheckFlag("message")

    End Sub
End Class
