<%@ Page Inherits="RainbowCart.admin_reg" %>
<html>
<head>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<title>產品註冊</title>
<script type="text/javascript">
function ToUpper(o) { o.value = o.value.toUpperCase(); }
</script>
</head>
<body>
<asp:Literal ID="Admin_Header" runat="server" />
<asp:Literal ID="Admin_Submenu" runat="server" />
<form id="form1" runat="server">
<table width="700" align="center" cellpadding="3" border="1">
<tr><th>產品註冊</th></tr>
<tr><td><asp:Label ID="message" runat="server" ForeColor="Red" /></td></tr>
<tr><td>
<asp:Panel ID="Panel1" runat="server">
產品序號：
<asp:TextBox ID="txSN1" runat="server" Columns="5" /> -
<asp:TextBox ID="txSN2" runat="server" Columns="5" /> -
<asp:TextBox ID="txSN3" runat="server" Columns="5" /> -
<asp:TextBox ID="txSN4" runat="server" Columns="5" /> -
<asp:TextBox ID="txSN5" runat="server" Columns="5" />
<asp:Label ID="message3" runat="server" /><br>
註冊的 IP 位址：<asp:TextBox ID="txSiteUrl" runat="server" /><br>
Email：<asp:TextBox ID="txEmail" runat="server" />
</asp:Panel>
</td></tr>
<tr><td align="center">
<asp:Button ID="btnReg" runat="server" Text="線上註冊" />
<asp:Button ID="btnReReg" runat="server" Text="重新註冊" OnClientClick="return confirm('確定要清除目前的註冊資料嗎?');" />
</td></tr>
</table>
</form>
<asp:Literal ID="Admin_Footer" runat="server" />
</body>
</html>
