''' <summary>
''' Adds one Marquee row from the Content, Url and target form fields when btnAdd is posted, passing
''' them as parameters, and then redirects to the admin_ad list. Without btnAdd the page only
''' renders its form, and access needs the advertisement flag.
''' </summary>
Public Class admin_ad_add
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("admin_ad_add")

        If GetParam("btnAdd") <> "" Then
            Update()
        End If

    End Sub

    Sub Update()
        Dim params As New ArrayList
        params.Add(New Object() {"@Content", GetParam("Content")})
        params.Add(New Object() {"@Url", GetParam("Url")})
        params.Add(New Object() {"@target", GetParam("target")})
        ExecuteNonQuery("Insert into Marquee(Content,Url,target) values(@Content,@Url,@target)", params)
        Response.Redirect("admin_ad.aspx")
    End Sub

    '檢查權限
    Protected Overrides Sub CheckSecurity()
        CheckFlag("advertisement")
    End Sub


End Class
