Imports System
Imports System.Web
Imports System.Web.mail
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.text.regularexpressions

Public Class admin_feedback_detail
    Inherits RainbowCartAdminBaseForm

    ''' <summary>
    ''' When an update is posted, Update saves and then redirects, and Response.Redirect ends the
    ''' response, so ReBindData only runs for plain views.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此放置使用者程式碼以初始化網頁
        InitBaseForm("admin_feedback_detail")

        If GetParam("btnUpdate") <> "" Then
            Update(GetParam("Replay"))
        End If

        ReBindData()

    End Sub

    ''' <summary>
    ''' Writes the reply text, the replier taken from Session("Admin") as set at login, the Online
    ''' value and the current time into one feedback row, then returns to the list.
    ''' </summary>
    Sub Update(Replay)
        Dim param As New ArrayList
        ' OleDb binds parameters by position, so these entries must stay in the order their
        ' placeholders appear in the UPDATE statement.
        param.Add(New Object() {"@Replay", GetParam("Replay")})
        param.Add(New Object() {"@Replayer", Session("Admin")})
        param.Add(New Object() {"@Online", GetParam("Online")})
        param.Add(New Object() {"@id", GetParam("id")})
        ExecuteNonQuery("Update feedback Set Replay=@Replay,ReplayDate=now,Replayer=@Replayer,Online=@Online Where id=@id", param)
        Response.Redirect("admin_feedback.aspx")
    End Sub

    Sub ReBindData()
        ' The id goes through ToSQL as a Number. Only the first matching row is read; if none is
        ' found, no variables are set.
        Dim dataFeedback As OleDbDataReader = ExecuteReader("Select * from feedback where id=" & ToSQL(GetParam("id"), "Number"))

        If dataFeedback.Read() Then
            SetVar("IP", GetValue(dataFeedback, "IP"))
            SetVar("Postdate", GetValue(dataFeedback, "Postdate"))
            SetVar("UserName", GetValue(dataFeedback, "UserName"))
            SetVar("UserMail", GetValue(dataFeedback, "UserMail"))
            SetVar("Comments", GetValue(dataFeedback, "Comments"))
            SetVar("Replay", GetValue(dataFeedback, "Replay"))
            ' Builds the variable name from "Online" followed by the stored value and sets it to
            ' checked, so only the template entry matching the current value is marked.
            SetVar("Online" & GetValue(dataFeedback, "Online"), "checked")
        End If

        dataFeedback.Close()
        dataFeedback = Nothing
    End Sub

    Protected Overrides Sub CheckSecurity()

        CheckFlag("message")

    End Sub


End Class
