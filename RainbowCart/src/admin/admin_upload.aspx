<%@ Page Inherits="RainbowCart.upload" %>
<html>
<head>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<title>上傳圖片</title>
</head>
<body>
<form id="form1" runat="server" enctype="multipart/form-data">
請選擇 jpg 或 gif 圖片：<asp:FileUpload ID="file1" runat="server" />
<asp:Button ID="btnUpload" runat="server" Text="上傳" />
</form>
</body>
</html>
