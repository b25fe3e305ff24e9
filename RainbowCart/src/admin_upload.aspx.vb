''' <summary>
''' Admin pop-up that stores one jpg or gif for a product as ProdId plus its extension, in the
''' uppath subfolder of pic. It then writes the saved relative path into the opener form field named
''' by frmname. Page_Load copies the three request values into fields that btnUpload_Click later
''' reads, and ends the response when uppath is empty. Access requires the product flag.
''' </summary>
Public Class upload
    Inherits RainbowCartAdminBaseForm

    Dim uppath, ProdId, frmname
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        uppath = Request("uppath")
        ProdId = Request("ProdId")
        frmname = Request("frmname")
        If uppath = "" Then '防止直接輸入Url進入該頁面
            Response.Write("<BLOCKQUOTE>參數錯誤！請返回前一個頁面<b>刷新後</b>上傳！")
            Response.Write("<br><A HREF='javascript:history.go(-1)'><b>點擊返回,然後刷新頁面</b></A></BLOCKQUOTE>")
            Response.End()
        End If
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("product")
    End Sub

    Protected Sub btnUpload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpload.Click

        Dim appdir As Object = "pic/"


        If file1.HasFile Then     '判斷客戶端是否有上傳


            Dim fileStr As String = file1.FileName         '得到上傳文件的完整文件名
            Dim fileLast() As String = fileStr.Split(".")

            ' The extension is the text after the last dot; "a.b.JPG" yields "JPG". A name with no
            ' dot yields the whole name, which fails the check below unless it is exactly gif or
            ' jpg.
            Dim filestype As String = fileLast(fileLast.Length - 1)   '得到上傳文件的後綴名，最後一個

            If filestype.ToLower <> "gif" And filestype.ToLower <> "jpg" Then     '驗證後綴名
                Response.Write("<BLOCKQUOTE>請確認上傳的圖片類型為 jpg 或者 gif ")
                Response.Write("<br><br>操作失敗！<A HREF='javascript:history.go(-1)'><b>點擊返回</b></A></BLOCKQUOTE>")
                Response.End()
                Exit Sub
            End If

            Dim newFileName As String           '重命名
            ' The extension keeps its original case, so the example above is saved as ProdId.JPG.
            newFileName = ProdId & "." & filestype

            Dim baseDir As String = IO.Path.GetFullPath(Server.MapPath("../" & appdir))
            ' The trailing separator stops the prefix test from accepting a sibling folder whose
            ' name starts with "pic".
            If Not baseDir.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then baseDir = baseDir & IO.Path.DirectorySeparatorChar
            Dim savePath As String = IO.Path.GetFullPath(Server.MapPath("../" & appdir & uppath & "/" & newFileName))
            ' The resolved path must lie under pic and keep exactly the expected file name. An
            ' uppath that climbs out with "..", or a ProdId containing separators, is therefore
            ' refused.
            If Not savePath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) OrElse IO.Path.GetFileName(savePath) <> newFileName Then
                Response.Write("<BLOCKQUOTE>參數錯誤！")
                Response.Write("<br><br>操作失敗！<A HREF='javascript:history.go(-1)'><b>點擊返回</b></A></BLOCKQUOTE>")
                Response.End()
                Exit Sub
            End If

            file1.SaveAs(savePath) '儲存文件
            Response.Write(file1.FileName)         '顯示上傳的原文件名
            Response.Write("已成功上傳至伺服器中。<br><br>重命名後的地址是：")
            Response.Write("<font color=red>" & appdir & uppath & "/" & newFileName & "</font><BR><br>預覽圖<BR>")
            Response.Write("<IMG SRC=../" & appdir & uppath & "/" & newFileName & ">")      '顯示


            Response.Write("<br><br><INPUT class=richButton id=finish name=finish onclick='javascript:window.close();' type=submit value=上傳完畢>&nbsp;&nbsp;")    '完成按鈕
            Response.Write("<script language=JavaScript>")

            Response.Write("function inserttext(){")
            ' Both values are JavaScript-string-encoded before being placed inside the
            ' double-quoted literals.
            Response.Write("self.opener.prodtable[""" & HttpUtility.JavaScriptStringEncode(frmname) & """].value =""" & HttpUtility.JavaScriptStringEncode(appdir & uppath & "/" & newFileName) & """;")   '賦值
            Response.Write("}")
            Response.Write("inserttext();")

            Response.Write("</script>")
        Else
            Response.Write("文件內容不能為空")
            Response.Write("<a href='javascript:history.go(-1);'>返回")
        End If
        Response.Write("<br>")
        ' Every path ends the response here, so no page markup follows the written output.
        Response.End()
    End Sub
End Class
