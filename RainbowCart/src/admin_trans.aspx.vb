''' <summary>
''' Admin list of Carriage shipping types and costs. On each request it first applies a delete or an
''' update, chosen by which button parameter is present, with delete taking precedence. It then
''' always lists every row. Access requires the config flag.
''' </summary>
Public Class admin_trans
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("admin_trans")
        If (GetParam("btnDelete") <> "") Then
            del(GetParam("ID"))
        ElseIf (GetParam("btnUpdate") <> "") Then
            update(GetParam("ID"))
        End If
        ShowData()
    End Sub

    Public Sub del(ByVal id)
        executenonquery("delete from Carriage where Num=" & ToSQL(id, "Number"))
    End Sub

    Public Sub update(ByVal id)
        Dim paramlist As New ArrayList
        paramlist.Add(New Object() {"@CarriageType", GetParam("CarriageType")})
        paramlist.Add(New Object() {"@CarriageCost", GetParam("CarriageCost")})
        ' Num is formatted through ToSQL as a number before being bound as a parameter.
        paramlist.Add(New Object() {"@Num", ToSQL(id, "Number")})
        executenonquery("Update Carriage Set CarriageType=@CarriageType,CarriageCost=@CarriageCost Where Num=@Num", paramlist)
    End Sub


    Public Sub ShowData()
        Dim i As Object = 1
        Dim rd As System.Data.OleDb.OleDbDataReader
        rd = ExecuteReader("Select * from Carriage order by Num")
        While rd.Read()
            ' i is an Object, so values below 10 become zero-padded strings (7 becomes "07"). The
            ' addition below converts "07" back to the number 8.
            If (i < 10) Then i = "0" & i
            SetVar("iCount", i)
            SetVar("ID", getvalue(rd, "Num"))
            SetVar("CarriageType", getvalue(rd, "CarriageType"))
            SetVar("CarriageCost", getvalue(rd, "CarriageCost"))
            Parse("DListShowTrans")
            i = i + 1
        End While
        rd.Close()
        rd = Nothing
    End Sub


    Protected Overrides Sub CheckSecurity()
        CheckFlag("config")
    End Sub
End Class
