''' <summary>
''' Refreshes the registration hash from the licence service when the application starts, and
''' counts the sessions in Application("OnlineUsersCount"), which AppHelper.GetOnlineUsersCount
''' reads for the footer's online users.
''' </summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        AppHelper.GetRegHashFromServer()
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        Application.Lock()
        Application("OnlineUsersCount") = CInt(Application("OnlineUsersCount")) + 1
        Application.UnLock()
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        Application.Lock()
        Application("OnlineUsersCount") = CInt(Application("OnlineUsersCount")) - 1
        Application.UnLock()
    End Sub
End Class
