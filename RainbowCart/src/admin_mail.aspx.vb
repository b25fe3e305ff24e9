Imports System
Imports System.Web
Imports System.Web.mail
Imports System.Web.UI.WebControls
Imports System.Data.OleDb

Public Class admin_mail
    Inherits RainbowCartAdminBaseForm

    ''' <summary>
    ''' Lists the mail address of each user with WantMessage '1' and Status 正常, parsing once per
    ''' row. No mail is sent by this code.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此放置使用者程式碼以初始化網頁
        InitBaseForm("admin_mail")
        Dim dataMailList As OleDbDataReader = ExecuteReader("select * from usermain where WantMessage='1' and Status='正常'")
        While dataMailList.Read
            SetVar("Usermail", GetValue(dataMailList, "Usermail"))
            Parse("DListShowMailList", True)
        End While
        dataMailList.Close()
        dataMailList = Nothing
    End Sub

    ''' <summary>
    ''' Uses the "client" flag instead of "message".
    ''' </summary>
    Protected Overrides Sub CheckSecurity()
        CheckFlag("client")
    End Sub

End Class
