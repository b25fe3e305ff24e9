''' <summary>
''' When btnAdd is posted, a Carriage row is inserted from the posted type and cost and the browser
''' is sent back to the listing. Without btnAdd the form is just rendered. Access requires the
''' product-config flag.
''' </summary>
Public Class admin_trans_add
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("admin_trans_add")
        If GetParam("btnAdd") <> "" Then
            Dim paramlist As New ArrayList
            paramlist.Add(New Object() {"@CarriageType", GetParam("CarriageType")})
            paramlist.Add(New Object() {"@CarriageCost", GetParam("CarriageCost")})
            executenonquery("Insert into Carriage(CarriageType,CarriageCost) values(@CarriageType,@CarriageCost)", paramlist)
            Response.Redirect("admin_trans.aspx")
        End If
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("config")
    End Sub
End Class
