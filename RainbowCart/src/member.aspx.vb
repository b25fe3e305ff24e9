''' <summary>
''' The member area, where AuthUser sends a guest: a guest gets the sign-in form, which comes back
''' here; a signed-in member gets the member links.
''' </summary>
Public Class member
    Inherits RainbowCartBaseForm

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("member")
        If Session("estore_userid") = "" Then
            SetVar("MemberMenu", "")
        Else
            SetVar("MemberLogin", "")
        End If
    End Sub
End Class
