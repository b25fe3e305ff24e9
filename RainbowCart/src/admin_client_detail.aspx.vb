''' <summary>
''' Shows one member's record for editing and saves posted changes. Page_Load runs UpdateData when
''' send is posted and then always calls ShowData, so the form reflects what was just written.
''' KouDefine both returns the discount value for a member type and emits one template row per Kou
''' entry, marking the matching one selected. ShowData also totals the member's orders with status
''' 99 and ticks the radio variables that match the stored values.
''' </summary>
Public Class admin_client_detail : Inherits RainbowCartAdminBaseForm


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("admin_client_detail")
        Dim Usernum = GetParam("Usernum")
        If GetParam("send") <> "" Then
            UpdateData(Usernum)
        End If
        ShowData(Usernum)
    End Sub

    Sub UpdateData(ByVal Usernum)
        ' Holds the application-wide lock for the whole update, so saves from concurrent requests
        ' through this page run one at a time.
        Application.Lock()

        '修改 Kou 的做法  20040304
        Dim params As New ArrayList

        params.Add(New Object() {"@UserType", GetParam("UserType")})
        ' The stored discount is derived from the chosen type and is not posted directly; when no
        ' Kou row matches, KouDefine returns Nothing.
        params.Add(New Object() {"@UserKou", KouDefine(GetParam("UserType"))})
        params.Add(New Object() {"@UserName", GetParam("UserName")})
        params.Add(New Object() {"@UserPassword", GetParam("UserPassword")})
        params.Add(New Object() {"@UserMail", GetParam("UserMail")})
        params.Add(New Object() {"@ZipCode", GetParam("ZipCode")})
        params.Add(New Object() {"@Address", GetParam("Address")})
        params.Add(New Object() {"@CompPhone", GetParam("CompPhone")})
        params.Add(New Object() {"@Sex", GetParam("Sex")})
        params.Add(New Object() {"@Birthday", GetParam("Birthday")})
        params.Add(New Object() {"@WantMessage", GetParam("WantMessage")})
        params.Add(New Object() {"@Memo", GetParam("Memo")})
        params.Add(New Object() {"@Status", GetParam("Status")})
        ' Entries are added in the same order as their placeholders appear in the statement, with
        ' @Usernum last for the WHERE clause; keep that order when adding columns.
        params.Add(New Object() {"@Usernum", Usernum})

        ExecuteNonQuery("Update [UserMain] Set [UserType]=@UserType,[UserKou]=@UserKou,[UserName]=@UserName,[UserPassword]=@UserPassword,[UserMail]=@UserMail,[ZipCode]=@ZipCode,[Address]=@Address,[CompPhone]=@CompPhone,[Sex]=@Sex,[Birthday]=@Birthday,[WantMessage]=@WantMessage,[Memo]=@Memo,[Status]=@Status Where [Usernum]=@Usernum", params)

        Application.UnLock()

    End Sub
    ''' <summary>
    ''' 用來定義回傳折扣率的方法
    ''' </summary>
    ''' <param name="userType">用會員類別取得要計算的折扣率</param>
    Function KouDefine(ByVal userType As String)
        ' Reads every Kou row even after a match, so the full type list is emitted to
        ' DListShowKou. If several rows share a type, the last one's UserKou wins, and with no
        ' match the result stays Nothing.
        Dim rtnValue
        Dim dr As System.Data.OleDb.OleDbDataReader = ExecuteReader("select * from Kou")
        While dr.Read
            Dim kouType As String = GetValue(dr, "UserType")
            SetVar("UserType", kouType)
            ' Reset on every row so that only the matching type carries the selected value.
            SetVar("selected", "")
            If kouType = userType Then
                rtnValue = GetValue(dr, "UserKou")
                SetVar("selected", "selected")
            End If
            Parse("DListShowKou", True)
        End While
        dr.Close()
        dr = Nothing
        Return rtnValue
    End Function

    Sub ShowData(ByVal Usernum)
        Dim dr As System.Data.OleDb.OleDbDataReader = ExecuteReader("Select * from UserMain Where Usernum=" & ToSQL(Usernum, "Number"))
        If dr.Read Then
            Dim UserId = GetValue(dr, "UserId")
            SetVar("UserId", UserId)

            ' Sums OrderSum over this member's orders with Status '99'. A sum over no rows comes
            ' back as DBNull, which is shown as 0 below.
            Dim dr2 As System.Data.OleDb.OleDbDataReader = ExecuteReader("Select Sum(OrderSum) from OrderList Where Status='99' and UserId=" & ToSQL(UserId, "Text"))
            dr2.Read()
            SetVar("TotalAmout", FormatNumber(iif(dr2.Item(0) Is DBNull.Value, 0, dr2.Item(0)), AppHelper.NumberDecimal))
            SetVar("IP", GetValue(dr, "IP"))

            '修改 Kou 的做法 20040304
            SetVar("DListShowKou", "") ' UpdateData's KouDefine has already filled the list once
            ' Called with the stored type, so the list marks the member's current type and the
            ' shown discount comes from the Kou table, not the UserKou column.
            Dim kou = KouDefine(GetValue(dr, "UserType"))

            SetVar("UserKou", kou)
            SetVar("UserName", GetValue(dr, "UserName"))
            SetVar("UserPassword", GetValue(dr, "UserPassword"))
            SetVar("UserMail", GetValue(dr, "UserMail"))
            SetVar("ZipCode", GetValue(dr, "ZipCode"))
            SetVar("Address", GetValue(dr, "Address"))
            SetVar("CompPhone", GetValue(dr, "CompPhone"))
            ' The variable name is built from the stored value, so a stored Sex of 1 sets Sex1 to
            ' checked; WantMessage below works the same way.
            SetVar("Sex" & GetValue(dr, "Sex"), "checked")
            SetVar("Birthday", GetValue(dr, "Birthday"))
            SetVar("WantMessage" & GetValue(dr, "WantMessage"), "checked")
            SetVar("Memo", GetValue(dr, "Memo"))

            Dim status = GetValue(dr, "Status")
            Dim sta
            ' Only these two statuses map to a choice, 1 and 0. Any other status leaves sta empty,
            ' so the variable set is plain Status rather than Status1 or Status0.
            If status = "正常" Then
                sta = "1"
            ElseIf status = "凍結" Then
                sta = "0"
            End If
            SetVar("Status" & sta, "checked")
            ' dr2 is closed inside this branch because it is opened only when the member row
            ' exists.
            dr2.Close()
            dr2 = Nothing
        End If
        dr.Close()
        dr = Nothing
    End Sub


    ''' <summary>
    ''' Gates the page on the "client" flag through CheckFlag.
    ''' </summary>
    Protected Overrides Sub CheckSecurity()
        CheckFlag("client")
    End Sub

End Class
