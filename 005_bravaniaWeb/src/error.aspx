<%@ Page Language="C#" Inherits="bravania.Web._error" %>
<html>
<head><title>提示</title></head>
<body>
<asp:Label id="errormsg" runat="server" />
<p><a href="Default.aspx">首页</a></p>
</body>
</html>
