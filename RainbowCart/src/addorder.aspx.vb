''' <summary>
''' Adds each ID from the comma-separated ProdId request value to the session's ProductList, then
''' redirects to ShoppingCart.aspx. Each ID is single-quoted with inner quotes doubled, and it is
''' skipped if that quoted form already occurs in the list. For example, "5,7,5" on an empty list
''' gives "'5', '7'".
''' </summary>
Public Class addorder
    Inherits System.Web.UI.Page

    Dim ProductList

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ProductList = Session("ProductList")
        Dim idlist = Split(Request("ProdId"), ",")
        For i As Integer = 0 To UBound(idlist)
            PutToShopBag(idlist(i), ProductList)
        Next
        Session("ProductList") = ProductList

        Response.Redirect("ShoppingCart.aspx")

    End Sub

    Sub PutToShopBag(ByVal Prodid, ByRef ProductList)
        Dim quotedId As String = "'" & Replace(CStr(Prodid), "'", "''") & "'"
        If Len(ProductList) = 0 Then
            ProductList = quotedId
        Else
            If InStr(ProductList, quotedId) <= 0 Then
                ProductList = ProductList & ", " & quotedId
            End If
        End If
    End Sub

End Class
