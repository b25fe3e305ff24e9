' Edits the custom home page settings. A posted form saves the checkbox flag and the rich-text
' content to config and echoes them back into the form, while a plain visit fills the form from
' the stored config.
Option Strict Off
Option Explicit On 

Public Class admin_portal
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在這裡放置使用者程式碼以初始化網頁
        LoadFreeTextBox()
        InitBaseForm("admin_portal")

        If GetParam("send") <> "" Then
            setConfig("UsedCustomHome", iif(GetParam("UsedCustomHome") = "on", True, False))
            setConfig("HomePageContent", GetParam("PostForm_PostBodyRichText"))

            SetVar("UsedCustomHome", iif(GetParam("UsedCustomHome") = "on", "checked", ""))
            SetVar("FreeTextBoxContent", GetParam("PostForm_PostBodyRichText"))
        Else
            ' The flag was saved as a Boolean, so it reads back as the text "True"; any other
            ' value leaves the checkbox unticked.
            SetVar("UsedCustomHome", iif(getConfig("UsedCustomHome") = "True", "checked", ""))
            SetVar("FreeTextBoxContent", getConfig("HomePageContent"))
        End If
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("config")
    End Sub
End Class
