''' <summary>
''' Sends the visitor to portal.aspx when the UsedCustomHome setting converts to True, and to
''' main.aspx otherwise; if getConfig throws or the value cannot convert, the flag stays False.
''' </summary>
Public Class _default
    Inherits RainbowCartBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim usedCustomHome As Boolean
        Try
            usedCustomHome = getConfig("UsedCustomHome")
        Catch ex As Exception

        End Try
        If usedCustomHome Then
            Response.Redirect("portal.aspx")
        Else
            Response.Redirect("main.aspx")
        End If
    End Sub

End Class
