''' <summary>
''' Clears a table group chosen by the del parameter, and its CheckSecurity override requires the
''' "clearall" flag. "prod" removes ProdType, FileOther, ProdMain and ProdClass, and "order" removes
''' OrderDetail and then OrderList. Each group is deleted in the listed order. An unrecognised
''' nonempty value deletes nothing but still shows the completion message.
''' </summary>
Public Class admin_clearall
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("admin_clearall")

        Select Case GetParam("del")
            Case "prod"
                ExecuteNonQuery("delete from ProdType")
                ExecuteNonQuery("delete from FileOther")
                ExecuteNonQuery("delete from ProdMain")
                ExecuteNonQuery("delete from ProdClass")
            Case "faq"
                ExecuteNonQuery("delete from Faq")
            Case "client"
                ExecuteNonQuery("delete from UserMain")
            Case "feedback"
                ExecuteNonQuery("delete from Feedback")
            Case "order"
                ExecuteNonQuery("delete from OrderDetail")
                ExecuteNonQuery("delete from OrderList")
            Case "news"
                ExecuteNonQuery("delete from news")
        End Select

        If GetParam("del") <> "" Then messagebox("清除完成!!")

    End Sub

    '檢查權限
    Protected Overrides Sub CheckSecurity()
        CheckFlag("clearall")
    End Sub

End Class
