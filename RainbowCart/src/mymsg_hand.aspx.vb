''' <summary>
''' Lists the signed-in member's messages, plus those addressed to 'ALL', newest first, after
''' applying any delete request, then clears the member's new flags; the clearing runs after
''' rendering so each unread message shows its new marker once.
''' </summary>
Public Class mymsg_hand
    Inherits RainbowCartBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AuthUser("member.aspx")
        InitBaseForm("mymsg_hand")
        Dim count
        Main_Del()

        SetVar("GetMsgCount", GetMsgCount())

        Dim sql As String = "select * from hand where name='ALL' or name=" & ToSQL(Session("estore_userid"), "Text") & " order by riqi desc"
        Dim dr As OleDb.OleDbDataReader = ExecuteReader(sql)
        count = 1
        ' With no messages, the empty-state block is rendered and the flag reset below is skipped.
        If Not dr.HasRows Then
            dr.Close()
            dr = Nothing
            SetVar("DListMyMsg", "")
            Parse("MyMsgNoRecords", False)
            Parse("FormMyMsg", False)
            Exit Sub
        End If

        Do While dr.Read()
            Dim neirong = dr("neirong")
            Dim riqi = dr("riqi")
            Dim isnew = dr("isnew")
            Dim fname = dr("fname")
            ID = dr("id")
            SetVar("neirong", neirong)
            SetVar("riqi", riqi)
            If isnew = "1" Then
                SetVar("isnew", "<font color=red>new!!</font>")
            Else
                SetVar("isnew", "")
            End If
            SetVar("fname", fname)
            SetVar("id", ID)
            SetVar("m", count)
            SetVar("MyMsgNoRecords", "")
            Parse("DListMyMsg", True)
            count = count + 1
        Loop
        dr.Close()
        dr = Nothing
        ' Only rows named for this member are reset; messages addressed to 'ALL' keep their isnew
        ' value.
        ExecuteNonQuery("UPDATE hand SET isnew ='0' WHERE name =" & ToSQL(Session("estore_userid"), "Text"))
    End Sub

    Sub Main_Del()
        ' The name condition limits deletion to the member's own messages; a delid pointing
        ' anywhere else removes nothing.
        Dim sqldel As String = "delete from hand where id=" & ToSQL(GetParam("delid"), "Number") & " and name=" & ToSQL(Session("estore_userid"), "Text")
        ExecuteNonQuery(sqldel)
    End Sub


End Class
