' Adds a payment type. When the add button is posted, the type and its message are inserted into
' Paydefault as parameters and the browser goes back to the payment-type list; otherwise the form
' just renders.
Option Strict Off
Option Explicit On 

Public Class admin_paytype_add
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '這邊放使用者的初始化程式以初始化網頁
        InitBaseForm("admin_paytype_add")

        If GetParam("btnAdd") <> "" Then
            Dim arr As New ArrayList
            arr.Add(New Object() {"@paytype", GetParam("paytype")})
            arr.Add(New Object() {"@paymentmessage", GetParam("paymentmessage")})
            ExecuteNonQuery("Insert into Paydefault(paytype,paymentmessage) values(@paytype,@paymentmessage)", arr)

            Response.Redirect("admin_paytype.aspx")
        End If
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("config")
    End Sub
End Class
