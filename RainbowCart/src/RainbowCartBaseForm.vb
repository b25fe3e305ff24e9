''' <summary>
''' Builds the shared storefront frame for public pages. Init loads the header, footer and left-menu
''' templates and sets site-wide config values. Load then fills the header's category search list
''' and login state, the footer's contact details and visit counter, a left menu of each category
''' with its subcategories, and a list of the most-clicked online products. Each list reads rows
''' through an OleDb reader, sets template variables for each row and parses a block, closing the
''' reader before it returns.
''' </summary>
Public Class RainbowCartBaseForm
    Inherits RainbowCartCore
    ''' <summary>
    ''' These are built when the page object is constructed, so sAppPath and TemplateExtension must already
    ''' be usable then.
    ''' </summary>
    Private sHeaderFileName As String = sAppPath & "Header." & TemplateExtension
    Private sFooterFileName As String = sAppPath & "Footer." & TemplateExtension
    Private sLeftMenuFileName As String = sAppPath & "LeftMenu." & TemplateExtension

    '預設樣板
    Private showval



    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init

        ' Init runs before Load in the page lifecycle, so these templates are already loaded when
        ' the Load handlers here and in derived pages set variables and parse blocks.
        LoadTemplate(sHeaderFileName, "Header")
        LoadTemplate(sFooterFileName, "Footer")
        LoadTemplate(sLeftMenuFileName, "LeftMenu")

        SetVar("Sitename", getConfig("Sitename"))
        SetVar("PriceOrigin", getConfig("PriceOrigin"))
        SetVar("PriceList", getConfig("PriceList"))
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Header_Show()
        Footer_Show()
        LeftMenu_Show()
        ProdHotShow()


    End Sub

    Public Sub Header_Show()
        LarCodeList()
        SetVar("TitleMessage", getConfig("TitleMessage"))
        SetVar("HeaderHello", getConfig("HeaderHello"))

        ' An empty estore_userid means no shopper is signed in. For guests the UserLogout variable
        ' is blanked; for signed-in shoppers UserLogin is blanked.
        If Session("estore_userid") = "" Then
            SetVar("UserLogout", "")
        Else
            SetVar("UserLogin", "")
        End If
    End Sub
    Public Sub LarCodeList()
        Dim dr As Data.OleDb.OleDbDataReader
        ' DISTINCT spans both columns, so a LarCode stored with two different LarSeq values is
        ' listed twice.
        Dim sqlstr As String = "select distinct LarCode,LarSeq from ProdClass order by LarSeq asc"
        dr = ExecuteReader(sqlstr)
        Do While dr.Read
            SetVar("searchLarCode", dr("LarCode"))
            Parse("DListSearchLarCode", True)
        Loop

        dr.Close()
        dr = Nothing
    End Sub
    Public Sub Footer_Show()
        SetVar("adm_addr", getConfig("adm_addr"))
        SetVar("Poweredby", getConfig("Poweredby"))
        SetVar("adm_mail", getConfig("adm_mail"))
        SetVar("adm_tel", getConfig("adm_tel"))
        SetVar("adm_msn", getConfig("adm_msn"))
        SetVar("Copyright", getConfig("Copyright"))
        If Request.Cookies("dscount") Is Nothing Then
            ' The cookie gets no expiry, so it lasts for the browser session and the counter rises
            ' once per session. For example, a stored 41 becomes 42.
            Response.Cookies("dscount").Value = "yes"
            setConfig("dscount", getConfig("dscount") + 1)
        End If
        SetVar("dscount", getConfig("dscount"))
        SetVar("dsusers", AppHelper.GetOnlineUsersCount())
    End Sub
    Public Sub LeftMenu_Show()
        Dim dr As Data.OleDb.OleDbDataReader
        Dim sqlstr As String = "select Distinct LarCode,LarSeq from ProdClass order by LarSeq"
        dr = ExecuteReader(sqlstr)
        If dr.HasRows = False Then
            dr.Close()
            dr = Nothing
            SetVar("DListShowDetail", "")
            Parse("ShowDetailNoRecords", False)
            Parse("FormShowDetail", False)
            Exit Sub
        End If
        Dim Items As Integer = 100
        Dim iCount As Integer = 0  '用以計數已經傳出的筆數。


        ' VB's And does not short-circuit, so Read still runs once after 100 categories have been
        ' emitted. That extra row is dropped when the reader closes.
        Do While dr.Read And iCount < Items      '傳回值為True才繼續回圈
            Dim larcode As String = GetValue(dr, "LarCode")
            SetVar("ShowDetailLarcode", larcode)
            SetVar("ShowDetailLarcodeUrlEncode", Server.UrlEncode(larcode))
            Dim sqlstr2 As String = "select MIDCode,MIDSeq from ProdClass where larcode=" & ToSQL(larcode) & " order by MIDSeq"
            Dim dr2 As Data.OleDb.OleDbDataReader = ExecuteReader(sqlstr2)
            Do While dr2.Read
                SetVar("ShowDetailMIDCode", dr2("MIDCode"))
                SetVar("ShowDetailMIDCodeUrlEncode", Server.UrlEncode(dr2("MIDCode")))


                ' Each subcategory row is appended to DListShowDetail. After the inner loop, that
                ' list is appended into DListShowBigDetail for the category and then cleared, so
                ' the next category's subcategories start from an empty list instead of repeating
                ' earlier ones.
                Parse("DListShowDetail", True)
            Loop
            dr2.Close()
            dr2 = Nothing
            Parse("DListShowBigDetail", True)
            SetVar("DListShowDetail", "")


            iCount = iCount + 1
        Loop

        dr.Close()
        dr = Nothing

        ' Blanking the no-records variable keeps that message out of the form once rows have been
        ' rendered.
        SetVar("ShowDetailNoRecords", "")
        Parse("FormShowDetail", False)
    End Sub

    Public Sub ProdHotShow()
        Dim where As String = ""
        Dim order As String = ""
        Dim FormTitle As String = ""
        Dim last As Boolean = False
        Dim Items As Integer = 6
        Dim iCount As Integer = 0
        Dim dr As Data.OleDb.OleDbDataReader
        Dim sqlstr As String  '查詢指令

        where = " where online=true "
        Order = " order by ClickTimes desc,AddDate desc"
        ' Only online products are listed, most clicked first, with newer additions breaking ties.
        sqlstr = "select top 8 * from ProdMain " & where & order

        dr = ExecuteReader(sqlstr)
        If dr.HasRows = False Then
            dr.Close()
            dr = Nothing
            SetVar("DListProdHotShow", "")
            Parse("ProdHotShowNoRecords", False)
            Parse("FormProdHotShow", False)
            Exit Sub
        End If

        ' Items is reset to 8 to match TOP 8, overriding the 6 set above. If the provider returns
        ' tied rows beyond TOP, the iCount cap still stops the list at 8.
        Items = 8
        iCount = 0

        Do While dr.Read And iCount < Items      '傳回值為True才繼續回圈
            '有效位置
            Dim ProdId = GetValue(dr, "ProdId")
            Dim ProdName = GetValue(dr, "ProdName")


            SetVar("ProdHotShowProdId", ProdId)


            SetVar("ProdHotShowProdName", ProdName)

            Parse("DListProdHotShow", True)
            '========================================================
            iCount = iCount + 1

        Loop

        dr.Close()
        dr = Nothing


        SetVar("ProdHotShowNoRecords", "")
        Parse("FormProdHotShow", False)

    End Sub

End Class
