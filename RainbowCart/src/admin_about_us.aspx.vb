''' <summary>
''' Immediately redirects to the page editor with page=page, and its CheckSecurity override requires
''' the "config" flag.
''' </summary>
Public Class admin_about_us
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Redirect("admin_about_us_page.aspx?page=page")
        InitBaseForm("admin_about_us")
    End Sub

    '檢查權限
    Protected Overrides Sub CheckSecurity()
        CheckFlag("config")
    End Sub


End Class
