''' <summary>
''' Blanks the admin and flag session values, then redirects to the admin login page.
''' </summary>
Public Class logout
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '把所有SESSION值都清空
        Session("admin") = ""
        Session("flag") = ""
        Response.Redirect("admin_login.aspx")
    End Sub

End Class
