' Manages payment types in Paydefault. Page_Load deletes or updates the posted ID, then ShowData
' lists all rows by ID, so the response reflects the change.
Imports System.Data.OleDb
Public Class admin_paytype
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("admin_paytype")

        If GetParam("btnDelete") <> "" Then
            del(GetParam("ID"))
        ElseIf GetParam("btnUpdate") <> "" Then
            update(GetParam("ID"))
        End If

        ShowData()

    End Sub

    Sub del(ByVal id)
        ' Removes the row outright, with ID passed through ToSQL as a Number.
        ExecuteNonQuery("delete from Paydefault where ID=" & ToSQL(id, "Number"))
    End Sub

    Sub update(ByVal id)
        Dim paras As New ArrayList '将update資料放在paras

        paras.Add(New Object() {"@paytype", GetParam("paytype")})
        paras.Add(New Object() {"@paymentmessage", GetParam("paymentmessage")})
        paras.Add(New Object() {"@ID", ToSQL(id, "Number")})

        ' Both text fields are always written, so an empty field stores an empty value.
        ExecuteNonQuery("Update Paydefault Set paytype=@paytype,paymentmessage=@paymentmessage Where ID=@ID", paras)
        '更新語法 
    End Sub

    Sub ShowData()
        Dim iCount As Object = 1
        Dim dr As OleDbDataReader
        dr = ExecuteReader("Select * from Paydefault order by ID")

        If dr.HasRows = True Then
            While dr.Read()
                ' Counts below 10 are padded to two digits, so 1 becomes "01"; the later + 1
                ' converts "01" back to a number and gives 2.
                If iCount < 10 Then iCount = "0" & iCount

                SetVar("iCount", iCount)
                SetVar("ID", GetValue(dr, "ID"))
                SetVar("Paytype", GetValue(dr, "Paytype"))
                SetVar("Paymentmessage", GetValue(dr, "Paymentmessage"))

                Parse("DListShowPaytype", True)

                iCount = iCount + 1

            End While
        Else
            ' With no rows, the repeated block is cleared so the template shows none.
            SetVar("DListShowPaytype", "")
        End If
        dr.Close()
        dr = Nothing
    End Sub

    Protected Overrides Sub CheckSecurity()
        CheckFlag("config")
    End Sub

End Class
