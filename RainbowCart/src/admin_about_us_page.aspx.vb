''' <summary>
''' Edits a config-stored page chosen by the page parameter. With page=page, the title is kept under
''' "page_Name" and the body under "page". Update runs first when btnUpdate is posted, so the values
''' shown afterwards are the ones just saved.
''' </summary>
Public Class admin_about_us_page
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadFreeTextBox()
        InitBaseForm("admin_about_us_page")

        If GetParam("btnUpdate") <> "" Then
            Update()
        End If

        SetVar("PageName", getConfig(GetParam("page") & "_Name"))
        SetVar("FreeTextBoxContent", getConfig(GetParam("page")))

    End Sub

    Sub Update()
        setConfig(GetParam("page") & "_Name", GetParam("PageName"))
        setConfig(GetParam("page"), GetParam("PostForm_PostBodyRichText"))
    End Sub

    '檢查權限
    Protected Overrides Sub CheckSecurity()
        CheckFlag("config")
    End Sub


End Class
