Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports System.Collections

Public Class admin_prod_manage_add
    Inherits RainbowCartAdminBaseForm


    ''' <summary>
    ''' Page-level state shared by Page_Load, ReBindData and the two dropdown builders. LarCode
    ''' comes from the query or from the stored row, MidCode only from the stored row, and ProdNum
    ''' from the id parameter.
    ''' </summary>
    Dim ProdNum, LarCode, MidCode


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not AppHelper.IsRegisted Then
            Dim c As Integer = ExecuteScalar("select count(1) from ProdMain")
            Dim n As Integer = 10
            ' The limit counts rows already in ProdMain. With 11 or more rows, an unregistered
            ' shop ends the response here, before the form or any save runs. With exactly 10 rows,
            ' the page still works.
            If c > n Then
                Response.Write(String.Format("<font color=red>您尚未註冊啟動，只能新增 {0}項產品。</font>", n))
                Response.End()
            End If
        End If
        LoadFreeTextBox()
        InitBaseForm("admin_prod_manage_add")

        LarCode = GetParam("LarCode")
        ProdNum = GetParam("id")

        '進行更新動作
        If (GetParam("btnAdd") <> "") Or (GetParam("btnUpdate") <> "") Then
            ' Saving runs before the form is bound, so an edit page shows the values just written.
            ModifyProd()
        End If


        ' With an id, the page is in edit mode: the add button and the add-only block are hidden,
        ' and the form is filled from the stored row.
        If ProdNum <> "" Then  '進行編輯動作
            SetVar("btnAdd", " style='display:none'")
            SetVar("DAddMode", "")
            ReBindData(ProdNum)
        Else
            SetVar("DEditMode", "")
            SetVar("btnUpdate", " style='display:none'")
            ' In add mode, each radio group defaults to its 0 option and both images to the
            ' placeholder pictures.
            SetVar("FileOther0", "checked")
            SetVar("Remark0", "checked")
            SetVar("tejia0", "checked")
            SetVar("Marquee0", "checked")
            SetVar("Online0", "checked")
            SetVar("ImgPrev", "pic/none.gif")
            SetVar("ImgFull", "pic/none_D.gif")
        End If
        ' These run after ReBindData, which may have filled LarCode and MidCode from the row, so
        ' the dropdowns preselect the stored category.
        ReBindLarCode(LarCode)
        ReBindMidCode(LarCode)
    End Sub


    '重新繫結資料數據
    Public Sub ReBindData(ByVal ProdNum)
        Dim dr As OleDbDataReader
        dr = ExecuteReader("select * from ProdMain Where ProdNum=" & ToSQL(ProdNum, "Number"))

        If dr.Read Then
            SetVar("ProdNum", GetValue(dr, "ProdNum"))

            SetVar("ProdId", GetValue(dr, "ProdId"))
            SetVar("ProdName", GetValue(dr, "ProdName"))
            SetVar("Model", GetValue(dr, "Model"))
            SetVar("iPriceOrigin", GetValue(dr, "PriceOrigin"))
            SetVar("iPriceList", GetValue(dr, "PriceList"))

            ' A LarCode given in the query takes precedence over the stored one.
            If LarCode = "" Then
                LarCode = GetValue(dr, "LarCode")
            End If
            SetVar("LarCode", LarCode)
            MidCode = GetValue(dr, "Midcode")
            SetVar("MidCode", MidCode)
            SetVar("Quantity", GetValue(dr, "Quantity"))

            SetVar("ProdDisc", GetValue(dr, "ProdDisc"))


            Dim tmpImgPrev = GetValue(dr, "ImgPrev")
            Dim tmpImgFull = GetValue(dr, "ImgFull")
            ' Empty image paths fall back to the same placeholder pictures used in add mode.
            SetVar("ImgPrev", iif((tmpImgPrev <> ""), tmpImgPrev, "pic/none.gif"))
            SetVar("ImgFull", iif((tmpImgFull <> ""), tmpImgFull, "pic/none_D.gif"))

            SetVar("FreeTextBoxContent", GetValue(dr, "MemoSpec"))

            ' Each radio group has one template variable per value, so a stored FileOther of 1
            ' sets FileOther1 to checked.
            SetVar("FileOther" & GetValue(dr, "FileOther"), "checked")

            SetVar("Remark" & GetValue(dr, "Remark"), "checked")
            SetVar("tejia" & GetValue(dr, "tejia"), "checked")
            SetVar("Marquee" & GetValue(dr, "Marquee"), "checked")
            SetVar("Online" & GetValue(dr, "Online"), "checked")
        End If
        dr.Close()
        dr = Nothing
    End Sub

    '更新產品資料
    Public Sub ModifyProd()
        Dim objConn As OleDbConnection
        Dim arrParams As New ArrayList
        Dim strSql As String

        '只允許輸入英數字
        If Regex.IsMatch(GetParam("ProdId"), "[^A-Za-z0-9]") Then
            Me.messagebox("產品編號只能包含英數字")
            Exit Sub
        End If

        Dim dr As OleDbDataReader
        arrParams.Add(New Object() {"@ProdId", GetParam("ProdId")})
        ' The ProdId lookup decides between update and insert, and the reader stays open until the
        ' statement text is chosen.
        dr = ExecuteReader("Select * from ProdMain Where ProdId=@ProdId", arrParams)

        arrParams.Clear()

        ' Fields are taken from the form as posted. The order of this list follows the
        ' placeholders of both statements, with ProdId last to match the update's Where clause and
        ' the insert's last column.
        arrParams.Add(New Object() {"@ProdName", Request.Form("ProdName")})
        arrParams.Add(New Object() {"@Model", Request.Form("Model")})
        arrParams.Add(New Object() {"@PriceOrigin", Request.Form("iPriceOrigin")})
        arrParams.Add(New Object() {"@PriceList", Request.Form("iPriceList")})
        arrParams.Add(New Object() {"@LarCode", Request.Form("LarCode")})
        arrParams.Add(New Object() {"@MidCode", Request.Form("Midcode")})
        arrParams.Add(New Object() {"@ProdDisc", Request.Form("ProdDisc")})
        arrParams.Add(New Object() {"@ImgPrev", Request.Form("ImgPrev")})
        arrParams.Add(New Object() {"@ImgFull", Request.Form("ImgFull")})
        arrParams.Add(New Object() {"@FileOther", String.Format("{0} ", Request.Form("FileOther"))})
        arrParams.Add(New Object() {"@Quantity", Request.Form("Quantity")})
        ' MemoSpec is filled from the rich-text editor's posted field.
        arrParams.Add(New Object() {"@MemoSpec", Request.Form("PostForm_PostBodyRichText")})
        arrParams.Add(New Object() {"@Remark", Request.Form("Remark")})
        arrParams.Add(New Object() {"@tejia", Request.Form("tejia")})
        arrParams.Add(New Object() {"@Marquee", Request.Form("Marquee")})
        ' CBool turns the posted radio value into a Boolean: "1" gives True and "0" gives False.
        arrParams.Add(New Object() {"@Online", CBool(Request.Form("Online"))})
        arrParams.Add(New Object() {"@ProdId", GetParam("ProdId")})

        ' An existing ProdId means that row is overwritten, even on a btnAdd post, so adding with
        ' a used ProdId edits that product.
        If dr.HasRows Then
            strSql = _
                "Update ProdMain " + _
                "Set ProdName=@ProdName,Model=@Model,PriceOrigin=@iPriceOrigin,PriceList=@iPriceList,LarCode=@LarCode,MidCode=@Midcode,ProdDisc=@ProdDisc,ImgPrev=@ImgPrev,ImgFull=@ImgFull,FileOther=@FileOther,Quantity=@Quantity,MemoSpec=@MemoSpec,Remark=@Remark,tejia=@tejia,Marquee=@Marquee,Online=@Online " + _
                "Where ProdId=@ProdId"
        Else
            strSql = _
              "Insert into ProdMain(ProdName,Model,PriceOrigin,PriceList,LarCode,MidCode,ProdDisc,ImgPrev,ImgFull,FileOther,Quantity,MemoSpec,Remark,tejia,Marquee,Online,ProdId) " + _
              "values(@ProdName,@Model,@PriceOrigin,@PriceList,@LarCode,@MidCode,@ProdDisc,@ImgPrev,@ImgFull,@FileOther,@Quantity,@MemoSpec,@Remark,@tejia,@Marquee,@Online,@ProdId)"

        End If
        dr.Close()
        ' The save runs on a fresh connection under a transaction, so a failing statement leaves
        ' ProdMain unchanged.
        objConn = New OleDbConnection(strConn)

        If objConn.State = ConnectionState.Closed Then
            objConn.Open()
        End If

        Dim tx As OleDbTransaction = objConn.BeginTransaction

        Try
            ExecuteNonQuery(objConn, strSql, arrParams, tx)
        Catch ex As Exception
            Response.Write(" 操作商品列表發生錯誤！！")
            ' Any failure, such as a price that is not a number, rolls back, writes the error text
            ' and closes the connection. Page_Load still goes on to bind the form.
            tx.Rollback()
            objConn.Close()
            Exit Sub
        End Try

        tx.Commit()
        objConn.Close()

    End Sub


    Public Sub ReBindLarCode(ByVal LarCode)
        Dim dr As OleDbDataReader

        dr = ExecuteReader("select Distinct LarCode,LarSeq from ProdClass order by LarSeq")

        Do While dr.Read
            ' selected is reset before each row, or one match would leave every later option
            ' selected too.
            SetVar("selected", "")
            If LarCode = GetValue(dr, "LarCode") Then
                SetVar("selected", "selected")
            End If
            SetVar("DLarCode", GetValue(dr, "LarCode"))
            Parse("DListLarCode", True)
        Loop
        dr.Close()
        dr = Nothing
    End Sub

    Public Sub ReBindMidCode(ByVal LarCode)
        Dim dr As OleDbDataReader
        Dim strSql As String
        Dim strLarWhere

        ' Without a LarCode every sub-category row is listed, because strLarWhere stays Nothing
        ' and adds nothing to the query.
        If LarCode <> "" Then
            strLarWhere = " Where LarCode=" & ToSQL(LarCode, "Text")
        End If

        strSql = "select LarCode,MidCode,MidSeq from ProdClass " & strLarWhere & " order by LarSeq,MidSeq"
        dr = ExecuteReader(strSql)

        Do While dr.Read
            SetVar("selected", "")
            ' This compares against the MidCode field, which ReBindData sets from the stored
            ' product.
            If MidCode = GetValue(dr, "Midcode") Then
                SetVar("selected", "selected")
            End If
            SetVar("DLarCode", GetValue(dr, "LarCode"))
            SetVar("DMidCode", GetValue(dr, "MidCode"))
            Parse("DListMidCode", True)
        Loop
        dr.Close()
        dr = Nothing
    End Sub


#Region " Web 表單設計工具所產生的程式碼 "

    Protected Overrides Sub CheckSecurity()
        CheckFlag("product")
    End Sub

#End Region


End Class
