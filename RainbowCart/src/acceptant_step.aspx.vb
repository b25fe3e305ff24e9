Option Strict Off
Option Explicit On

''' <summary>
''' Runs the shared base-form setup for the "acceptant_step" template and does nothing else.
''' </summary>
Public Class acceptant_step
    Inherits RainbowCartBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("acceptant_step")
    End Sub
End Class
