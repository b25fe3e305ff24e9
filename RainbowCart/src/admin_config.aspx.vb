''' <summary>
''' Edits site settings stored as variable/value rows in the config table. On the first Init of a
''' session, a few text settings are written back with their current values, and the two boolean
''' options are set to False when empty. Page_Load exposes every row to the template, gives
''' True/False values a checked/blank radio pair, and on send saves only the fields whose posted
''' value differs from their i-prefixed copy.
''' </summary>
Public Class admin_config : Inherits RainbowCartAdminBaseForm

    Private Sub admin_config_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' The session flag set at the end makes this block run once per session.
        If Session("admin_config_Init") Is Nothing Then
            '20040406改寫
            setConfig("TitleMessage", getConfig("TitleMessage"))
            setConfig("SiteMessage", getConfig("SiteMessage"))
            setConfig("SiteMemo", getConfig("SiteMemo"))
            setConfig("Adm_fax", getConfig("Adm_fax"))

            If getConfig("OtherProdRange") = "" Then setConfig("OtherProdRange", False)
            If getConfig("SearchShowFullResult") = "" Then setConfig("SearchShowFullResult", False)
            Session("admin_config_Init") = True
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitBaseForm("admin_config")

        Dim sSQL As String = "Select * from config"
        Dim dr As System.Data.OleDb.OleDbDataReader

        dr = ExecuteReader(sSQL)

        '總表單是否更新過
        Dim blnUpdated = False

        While dr.Read()

            Dim strVar As String = GetValue(dr, "config_variable")
            SetVar("Config" & strVar, GetValue(dr, "config_value"))

            ' For a boolean, a row Foo=True sets FooFalse to blank and FooTrue to " checked", so
            ' the template's radio pair shows the stored choice.
            If GetValue(dr, "config_value") = "True" Or GetValue(dr, "config_value") = "False" Then

                ' Boolean
                SetVar(String.Format("{0}{1}", strVar, Not CBool(GetValue(dr, "config_value"))), "")
                SetVar(String.Format("{0}{1}", strVar, GetValue(dr, "config_value")), " checked")
            End If

            ' A field counts as changed only when it differs from its i-prefixed posted copy, so
            ' unchanged settings are not rewritten. The template variables are then refreshed from
            ' the posted value, so this response already shows the new setting.
            If GetParam("send") <> "" AndAlso GetParam(strVar) <> GetParam("i" & strVar) Then
                ' Update
                setConfig(strVar, GetParam(strVar))

                '單一變數之更新
                SetVar("Config" & strVar, GetParam(strVar))

                If GetParam(strVar) = "True" Or GetParam(strVar) = "False" Then

                    ' Boolean
                    SetVar(String.Format("{0}{1}", strVar, Not CBool(GetParam(strVar))), "")
                    SetVar(String.Format("{0}{1}", strVar, GetParam(strVar)), " checked")

                End If
                blnUpdated = True
            End If
        End While

        dr.Close()
        dr = Nothing

        If blnUpdated Then
            messagebox("更新成功!!")
        End If

    End Sub


    Protected Overrides Sub CheckSecurity()
        CheckFlag("config")

    End Sub
End Class
