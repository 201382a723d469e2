<%@ Page Language="C#" Inherits="bravania.Web.exlist" %>
<html>
<head><title>自测试卷</title></head>
<body>
<asp:Label id="Lblmu" runat="server" />
</body>
</html>
