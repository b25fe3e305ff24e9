''' <summary>
''' Admin page for the Marquee table. A post with btnDelete or btnUpdate first deletes or rewrites
''' the rows whose MarNum values arrive in the comma-separated id form field. Then every row is
''' bound into the repeated DListAD template block, so the list already shows the change. Delete and
''' Update share the same id check, so an id list with any part that is not an integer changes
''' nothing. Access needs the advertisement flag, checked in CheckSecurity.
''' </summary>
Public Class admin_ad
    Inherits RainbowCartAdminBaseForm

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("admin_ad")

        If GetParam("btnDelete") <> "" Then
            Delete()
        ElseIf GetParam("btnUpdate") <> "" Then
            Update()
        End If

        ReBindDataGrid()
    End Sub

    Sub Delete()

        Dim id
        id = Replace(Request.Form("id"), "'", "")

        ' An empty id, or one made only of quotes, leaves before any SQL is built, so no query
        ' with an empty in list is run.
        If id = "" Then Exit Sub

        Dim n As Integer
        ' Each part must parse as an Integer, so "3,7" passes while "3,x" leaves the method before
        ' the raw id text is spliced into the in list.
        For Each part As String In Split(id, ",")
            If Not Integer.TryParse(part, n) Then Exit Sub
        Next

        ExecuteNonQuery("delete from Marquee where MarNum in (" & id & ")")
    End Sub

    Sub Update()

        Dim id
        id = Replace(Request.Form("id"), "'", "")

        If id = "" Then Exit Sub

        Dim n As Integer
        For Each part As String In Split(id, ",")
            If Not Integer.TryParse(part, n) Then Exit Sub
        Next

        Dim params As New ArrayList
        params.Add(New Object() {"@Content", GetParam("Content")})
        params.Add(New Object() {"@Url", GetParam("Url")})
        params.Add(New Object() {"@target", GetParam("target")})
        ExecuteNonQuery("Update Marquee Set Content=@Content,Url=@Url,target=@target where MarNum in (" & id & ")", params)
    End Sub

    Sub ReBindDataGrid()
        Dim drData As OleDb.OleDbDataReader
        drData = ExecuteReader("Select * from Marquee")
        Dim i
        i = 0
        If Not drData.HasRows Then
            ' With no rows the repeated block is blanked, so the template shows no list entries.
            SetVar("DListAD", "")
        End If
        While (drData.Read())
            SetVar("MarNum", GetValue(drData, "MarNum"))
            SetVar("Content", GetValue(drData, "Content"))
            SetVar("Url", GetValue(drData, "Url"))
            ' The template has one variable per target value: a row whose target is X sets
            ' targetX, which marks only that option as selected.
            SetVar("target" & GetValue(drData, "target"), "selected")
            i = i + 1
            ' The counter is zero-padded to two digits: row 3 shows 03 and row 12 shows 12.
            If i < 10 Then
                SetVar("iCounter", "0" & i)
            Else
                SetVar("iCounter", i)
            End If
            Parse("DListAD", True)
            SetVar("target" & GetValue(drData, "target"), "") ' else the next row's select keeps this option selected too
        End While
        drData.Close()
        drData = Nothing
    End Sub

    '檢查權限
    Protected Overrides Sub CheckSecurity()
        CheckFlag("advertisement")
    End Sub


End Class
