Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MailPost
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Admin page for activating the product online. When the app already reports itself registered,
''' the form is hidden. Otherwise the five serial boxes get client-side upper-casing, and the
''' register button asks the browser to confirm the site URL first. On click, the serial parts are
''' joined with hyphens and sent with the email and URL to a web service. On success, the returned
''' hash and the serial go into config and a registration file. Both button handlers clear the
''' cached Application("IsRegisted") entry.
''' </summary>
Public Class admin_reg
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Leaving early when registered means the upper-casing and confirm handlers are never
        ' attached.
        If AppHelper.IsRegisted Then
            btnReg.Visible = False
            Panel1.Visible = False
            message.Text = "產品已啟動!!"
            Exit Sub
        End If

        AddAttributes(txSN1, txSN2, txSN3, txSN4, txSN5)

        If Not Page.IsPostBack Then
            ' The URL is set only on the first load, so a value the user has edited survives
            ' postbacks.
            txSiteUrl.Text = AppHelper.SiteUrl
        End If

        ' The confirm text reads the URL box's live browser value through its ClientID. Returning
        ' false from confirm cancels the postback.
        btnReg.Attributes.Add("onclick", String.Format("return confirm('您目前所要註冊的IP位址是'+{0}.value+'?\n請確認您要註冊的IP位址是否正確，註冊後，您將不能任意修改IP位址\n若您更換系統或需更換IP位址，必需重新執行產品註冊');", txSiteUrl.ClientID))


    End Sub

    Sub AddAttributes(ByVal ParamArray txts() As TextBox)
        Dim txt As TextBox

        For Each txt In txts
            txt.Attributes.Add("onkeyup", "ToUpper(this);")
            txt.Attributes.Add("onchange", "ToUpper(this);")
        Next
    End Sub

    Private Sub admin_reg_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

        Admin_Submenu.Text = ReadAllText("Admin_Submenu")
        Admin_Header.Text = ReadAllText("Admin_Header")
        Admin_Footer.Text = ReadAllText("Admin_Footer")
    End Sub

    Public Function ReadAllText(ByVal filename As String) As String
        ' The path resolves relative to this page. A missing fragment shows its full path as text
        ' instead of throwing.
        Dim s As String = Server.MapPath((filename + ".htm"))
        If IO.File.Exists(s) Then
            Return IO.File.ReadAllText(s, System.Text.Encoding.Default)
        Else
            Return String.Format("{0} 檔案不存在!!", s)
        End If
    End Function

    Protected Sub btnReg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReg.Click

        ' Any empty part stops registration. With Or, all five comparisons are evaluated.
        If txSN1.Text = "" Or txSN2.Text = "" Or txSN3.Text = "" Or txSN4.Text = "" Or txSN5.Text = "" Then
            message.Text = "請輸入產品序號!!"

        '增加對Email的檢查
        ElseIf Not Regex.IsMatch(txEmail.Text, "\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*") Then
            message.Text = "請輸入有效Email !!"

        Else
            Try  '線上註冊

                Dim shop As New RainbowCart.valnetec.RainbowShoppingcart
                Dim sn As String = String.Format("{0}-{1}-{2}-{3}-{4}", txSN1.Text, txSN2.Text, txSN3.Text, txSN4.Text, txSN5.Text)
                ' rs(0) is a string that the If converts to Boolean. rs(1) holds the hash on
                ' success or the service's message on failure.
                Dim rs() As String = shop.FastRegister(sn, txEmail.Text, txSiteUrl.Text)

                If rs(0) Then
                    message.Text = "註冊成功!!如果您之前已註冊啟動過，則先前所註冊的系統將會失效，僅最後註冊之系統可以執行。"

                    Dim RCConfig As New RainbowCartCore
                    RCConfig.setConfig("UrlHash", rs(1))
                    RCConfig.setConfig("SerialNo", String.Format("{0}-{1}-{2}-{3}-{4}", txSN1.Text, txSN2.Text, txSN3.Text, txSN4.Text, txSN5.Text))

                    '寫註冊檔
                    Dim r As Boolean = AppHelper.WriteHCode(rs(1))
                    ' Config is already updated even when the file write fails. The message names
                    ' the file the admin must create by hand.
                    If r = False Then
                        message.Text = String.Format("註冊成功!!<BR>權限不足註冊檔寫入失敗，請在自行在主機上新增檔名為： {0} 的註冊檔", rs(1))
                    End If
                Else
                    message.Text = rs(1)
                End If

            Catch ex As Exception
                ' Any exception lands here, including an unreachable service or an rs(0) that
                ' cannot convert.
                message.Text = "連線註冊失敗!! 請改用註冊檔註冊!!"
            End Try
        End If

        '註冊結果清除快取    
        System.Web.HttpContext.Current.Application("IsRegisted") = Nothing

    End Sub

    Protected Sub btnReReg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReReg.Click
        Dim RCConfig As New RainbowCartCore
        ' Blanking both settings and dropping the cached flag before redirecting lets Page_Load
        ' run its registration check again.
        RCConfig.setConfig("UrlHash", "")
        RCConfig.setConfig("SerialNo", "")
        System.Web.HttpContext.Current.Application("IsRegisted") = Nothing

        Response.Redirect("admin_reg.aspx")

    End Sub


End Class
