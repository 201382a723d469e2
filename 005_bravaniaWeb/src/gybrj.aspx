<%@ Page Language="C#" Inherits="bravania.Web.AboutPage" %>
<html>
<head><title>关于本软件</title></head>
<body>
<p>网络考试系统 <asp:Label id="Lblver" runat="server" /></p>
</body>
</html>
