''' <summary>
''' Shows a configured page: the page parameter n selects config keys "pagen_Name" for the title and
''' "pagen" for the body.
''' </summary>
Public Class page
    Inherits RainbowCartBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("page")
        SetVar("PageName", getConfig("page" & GetParam("page") & "_Name"))
        SetVar("PageContent", getConfig("page" & GetParam("page")))
    End Sub

End Class
