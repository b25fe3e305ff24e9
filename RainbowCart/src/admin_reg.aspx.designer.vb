Option Strict On
Option Explicit On


Partial Public Class admin_reg

    '''<summary>
    '''Admin_Submenu 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents Admin_Submenu As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Admin_Header 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents Admin_Header As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''message 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents message As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Panel1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''txSN1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txSN1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txSN2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txSN2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txSN3 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txSN3 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txSN4 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txSN4 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txSN5 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txSN5 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''message3 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents message3 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txSiteUrl 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txSiteUrl As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txEmail 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txEmail As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnReg 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btnReg As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnReReg 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btnReReg As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Admin_Footer 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改欄位宣告的位置從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents Admin_Footer As Global.System.Web.UI.WebControls.Literal
End Class
