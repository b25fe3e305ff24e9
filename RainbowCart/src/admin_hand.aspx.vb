Imports System
Imports System.Web
Imports System.Web.mail
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.text.regularexpressions

Public Class admin_hand
    Inherits RainbowCartAdminBaseForm

    ''' <summary>
    ''' Echoes name into the template, then calls Update on every load. Update only writes something
    ''' when neirong was posted.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此放置使用者程式碼以初始化網頁
        InitBaseForm("admin_hand")
        SetVar("name", GetParam("name"))
        Update()
    End Sub
    Sub Update()
        Dim name
        dim neirong
        dim returnUrl
        name = GetParam("name")
        ' neirong is read from Request.Form only, while name and returnUrl come through GetParam.
        neirong = request.Form("neirong")
        returnUrl = GetParam("returnUrl")
        If Not neirong = "" Then
            Dim param As New ArrayList
            param.Add(New Object() {"@name", name})
            param.Add(New Object() {"@neirong", neirong})
            ' Messages sent from this page are stored with fname fixed to 管理員, and riqi is set
            ' from the database's now.
            param.Add(New Object() {"@fname", "管理員"})
            ExecuteNonQuery("Insert into hand(name,neirong,riqi,fname) values(@name,@neirong,now,@fname)", param)
            ' A return target that is not local falls back to admin_order.aspx. The target is then
            ' JavaScript-string-encoded before going inside the single-quoted script literal.
            If Not IsLocalUrl(CStr(returnUrl)) Then
                returnUrl = "admin_order.aspx"
            End If
            Response.Write("<script>alert('發送完成!!');location='" & HttpUtility.JavaScriptStringEncode(CStr(returnUrl)) & "';</script>")
        End If
    End Sub

    Private Function IsLocalUrl(ByVal url As String) As Boolean
        If url Is Nothing OrElse url = "" Then Return False
        If url.StartsWith("//") OrElse url.StartsWith("/\") OrElse url.StartsWith("\") Then Return False
        For Each c As System.Char In url
            If System.Char.IsControl(c) Then Return False
        Next
        Dim absolute As System.Uri = Nothing
        Return Not System.Uri.TryCreate(url, System.UriKind.Absolute, absolute)
    End Function

    Protected Overrides Sub CheckSecurity()
        CheckFlag("message")
    End Sub
End Class
