''' <summary>
''' Sets up the base form as "portal", then fills HomePageContent from the setting of the same name.
''' </summary>
Public Class portal
    Inherits RainbowCartBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("portal")
        SetVar("HomePageContent", getConfig("HomePageContent"))
    End Sub

End Class
