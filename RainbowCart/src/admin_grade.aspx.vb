Imports System
Imports System.Web
Imports System.Web.mail
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.text.regularexpressions

Public Class admin_grade
    Inherits RainbowCartAdminBaseForm

    ''' <summary>
    ''' Delete takes precedence when both buttons are posted. ShowData runs afterwards in either
    ''' case, so the grid reflects the change.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此放置使用者程式碼以初始化網頁
        InitBaseForm("admin_grade")
        If GetParam("btnDelete") <> "" Then
            del(GetParam("ID"))
        ElseIf GetParam("btnUpdate") <> "" Then
            update(GetParam("ID"))
        End If
        ShowData()
    End Sub

    ''' <summary>
    ''' Removes the Kou row outright; the id goes through ToSQL as a Number.
    ''' </summary>
    Sub del(id)
        ExecuteNonQuery("delete from Kou where ID=" & ToSQL(id, "Number"))
    End Sub

    ''' <summary>
    ''' The parameters are positional and follow the SET/WHERE order. The ID is also passed through
    ''' ToSQL before being bound.
    ''' </summary>
    Sub update(id)
        Dim param As New ArrayList
        param.Add(New Object() {"@UserType", GetParam("UserType")})
        param.Add(New Object() {"@UserKou", GetParam("UserKou")})
        param.Add(New Object() {"@ID", ToSQL(id, "Number")})
        ExecuteNonQuery("Update Kou Set UserType=@UserType,UserKou=@UserKou Where ID=@ID", param)
    End Sub

    ''' <summary>
    ''' Lists every Kou row by ID with a 1-based counter j, so the displayed numbering stays
    ''' continuous even when IDs have gaps after deletes.
    ''' </summary>
    Sub ShowData()
        Dim j As Object = 1
        Dim dataKou As OleDbDataReader = ExecuteReader("Select * from Kou order by ID")
        While dataKou.Read
            SetVar("iCount", j)
            SetVar("ID", GetValue(dataKou, "ID"))
            SetVar("UserType", GetValue(dataKou, "UserType"))
            SetVar("UserKou", GetValue(dataKou, "UserKou"))
            Parse("DListShowGrade", True)
            j += 1
        End While
        dataKou.Close()
        dataKou = Nothing
    End Sub

    ''' <summary>
    ''' Uses the "config" flag, shared with admin_grade_add.
    ''' </summary>
    Protected Overrides Sub CheckSecurity()
        CheckFlag("config")
    End Sub
End Class
