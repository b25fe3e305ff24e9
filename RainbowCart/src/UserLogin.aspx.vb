''' <summary>
''' Handles both logout and login for the store. A request with userlogout=logout clears the
''' session's user and cart values and goes to the home page. Otherwise, the one-time verification
''' code, the UserLogin form flag and non-empty credentials are checked in turn, and any failure
''' ends at an error page. The user is then looked up among active accounts and the stored password
''' compared. On success the session is filled and the account's IP and last-login date are updated,
''' and the request goes to ReturnUrl only if IsLocalUrl accepts it.
''' </summary>
Public Class userlogin
    Inherits RainbowCartBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Request("userlogout") = "logout" Then
            Session("estore_userid") = ""
            Session("estore_password") = ""
            Session("estore_userleavel") = ""

            Session("ProductList") = ""
            Session("subsList") = ""
            Session("Quatityt") = ""

            Response.Redirect("default.aspx")

        End If

        Dim userid As Object = GetParam("userid")
        Dim password As Object = GetParam("password")
        Dim sql As String
        Dim dr As System.Data.OleDb.OleDbDataReader
        Dim code As String = CStr(Session("verifycode"))
        Session.Remove("verifycode") ' a code is good for one try
        ' A missing session code becomes an empty string and always fails; the posted code is
        ' upper-cased before the exact comparison.
        If code = "" OrElse UCase(Request.Form("verifycode")) <> code Then
            ' Redirect with no second argument ends the response, so no later step runs after any
            ' failed check.
            Response.Redirect("error.aspx?error=010")
        End If

        If Request.Form("UserLogin") <> "True" Then

            Response.End()

        End If

        If userid = "" Or password = "" Then
            Response.Redirect("error.aspx?error=004")
        End If
        ' Logging in again as the user already held in the session is refused.
        If userid = Session("estore_userid") Then
            Response.Redirect("error.aspx?error=005")
        End If
        sql = "select * from usermain where userid=" & ToSQL(userid, "Text") & " and Status='正常'"
        dr = ExecuteReader(sql)
        If dr.Read Then
            If dr.Item("UserPassword") = password Then
                Session("estore_userid") = userid
                Session("estore_password") = password
                Session("loginpass") = "ok"


                Dim arList As New ArrayList
                'Update information in the usermain
                arList.Add(New Object() {"@IP", Request.ServerVariables("REMOTE_ADDR")})
                arList.Add(New Object() {"@LastLogin", Today})
                arList.Add(New Object() {"@userid", userid})
                ExecuteNonQuery("Update usermain set IP=@IP,LastLogin=@LastLogin Where userid=@userid", arList)
            Else
                dr.Close()
                Response.Redirect("error.aspx?error=004")
            End If
        Else
            dr.Close()
            Response.Redirect("error.aspx?error=003")
        End If
        dr.Close()
        dr = Nothing

        If Request("ReturnUrl") <> "" AndAlso IsLocalUrl(Request("ReturnUrl")) Then
            Response.Redirect(Request("ReturnUrl"))
        Else
            Response.Redirect("default.aspx")
        End If
    End Sub

    Friend Shared Function IsLocalUrl(ByVal url As String) As Boolean
        If url Is Nothing Then Return False
        Dim u As String = url.Trim().Replace("\", "/")
        If u.Length = 0 OrElse u.StartsWith("//") Then Return False
        For Each ch As Char In u
            If AscW(ch) < 32 OrElse AscW(ch) = 127 Then Return False
        Next
        Dim firstSep As Integer = u.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        Dim colon As Integer = u.IndexOf(":"c)
        If colon >= 0 AndAlso (firstSep < 0 OrElse colon < firstSep) Then Return False
        Return True
    End Function

End Class
