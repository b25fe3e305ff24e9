''' <summary>
''' Tells a registering user whether a login id is free by looking it up in UserMain and putting an
''' HTML notice into the public message field; an empty id gets a prompt to enter one.
''' </summary>
Public Class reg_detectname
    Inherits RainbowCartBaseForm
    Public message As String
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Single quotes are swapped for another character before the id is spliced into the query
        ' text.
        Dim UserId = Replace(Request("UserId"), "'", "』")
        If UserId <> "" Then
            Dim sql As String
            Dim dr As OleDb.OleDbDataReader
            sql = "SELECT * FROM UserMain where UserId= '" & UserId & "'"
            dr = ExecuteReader(sql)
            If dr.Read Then
                message = "<font color=red><b>對不起！</b><br><br>該登入帳號已經有人使用<br><br>請選擇別的登入帳號!</font>"
            Else
                message = "<font color=red><b>恭喜您！</b><br><br>該登入帳號目前暫無人使用</font>"
            End If
            dr.Close()
            dr = Nothing
        Else
            message = "<font color=red><b>對不起！</b><br><br>請您填寫帳號</font>"
        End If
    End Sub

End Class
