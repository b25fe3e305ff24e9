' Gives admin pages a common startup. On Load, unless LoadMenu is turned off, it sends visitors
' without an Admin session value to the login page, runs the subclass's CheckSecurity, then loads
' the admin header, submenu and footer templates. CheckFlag is a per-action permission check that
' shows a message and sends the browser back to the referring page, whose address RefererBackUrl
' filters first.
Imports System.Web

Public MustInherit Class RainbowCartAdminBaseForm
    Inherits RainbowCartCore

	''' <summary>
	''' When a subclass sets this False before Load, Page_Load skips InitAdminBase entirely,
	''' including the login redirect and CheckSecurity, unless the subclass calls it itself.
	''' </summary>
	Private _LoadMenu As Boolean = True
	Protected Property LoadMenu() As Boolean
		Get
			Return _LoadMenu
		End Get
		Set(ByVal Value As Boolean)
			_LoadMenu = Value
		End Set
	End Property

	Protected MustOverride Sub CheckSecurity()

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		If LoadMenu Then InitAdminBase()

	End Sub

	Public Sub InitAdminBase()
        If HttpContext.Current.Session("Admin") = "" Then
            ' Response.Redirect with one argument ends the request, so CheckSecurity and the
            ' template loading never run for a visitor without an Admin session. The current
            ' referrer is passed along as returnUrl.
            HttpContext.Current.Response.Redirect("admin_login.aspx?returnUrl=" & HttpUtility.UrlEncode(HTTP_REFERER))
        End If

		CheckSecurity()

        Dim AdminHeader = sAppPath & "Admin_Header." & TemplateExtension
        Dim AdminSubmenu = sAppPath & "Admin_Submenu." & TemplateExtension
        Dim AdminFooter = sAppPath & "Admin_Footer." & TemplateExtension

        LoadTemplate(AdminHeader, "Admin_Header")
        LoadTemplate(AdminSubmenu, "Admin_Submenu")
        LoadTemplate(AdminFooter, "Admin_Footer")
    End Sub
    Public Sub CheckFlag(ByVal flag)

        ' This is a substring test. With a session flag of "ABC", CheckFlag("B") finds position 2
        ' and passes, while "D" yields 0 and is refused.
        If InStr(CStr(HttpContext.Current.Session("flag")), CStr(flag)) = 0 Then


            MessageBox(RainbowCartCore_NoPermission)
            Dim backUrl As String = RefererBackUrl()
            ' Three fallbacks send the browser back: a meta refresh, a script, then a plain link,
            ' each encoded for its own context. Response.End then stops the rest of the page.
            HttpContext.Current.Response.Write("<META HTTP-EQUIV=Refresh CONTENT=""0; URL=" & HttpUtility.HtmlEncode(backUrl) & """>")

            HttpContext.Current.Response.Write("<script>location='" & HttpUtility.JavaScriptStringEncode(backUrl) & "';</script>")

            HttpContext.Current.Response.Write("<A href='" & HttpUtility.HtmlEncode(backUrl) & "'>前一頁</A>")
            HttpContext.Current.Response.End()
        End If
    End Sub

    Private Function RefererBackUrl() As String
        Dim url As String = HTTP_REFERER
        If String.IsNullOrEmpty(url) Then Return ""
        Dim u As Uri = Nothing
        ' An absolute URI whose scheme is neither http nor https, such as ftp, yields an empty
        ' string. A relative or unparsable value fails TryCreate and is returned unchanged.
        If Uri.TryCreate(url, UriKind.Absolute, u) AndAlso u.Scheme <> Uri.UriSchemeHttp AndAlso u.Scheme <> Uri.UriSchemeHttps Then Return ""
        Return url
    End Function
    Public Sub LoadFreeTextBox()
        '===================================================================================
        'FreeTextBox JS 檔案
        Dim strTemplateFileName = sAppPath & "FreeTextBox." & TemplateExtension
        LoadTemplate(strTemplateFileName, "FreeTextBox")
        '===================================================================================
    End Sub

End Class
