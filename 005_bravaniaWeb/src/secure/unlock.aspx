<%@ Page Language="C#" Inherits="bravania.Web.unlock" %>
<html>
<head><title>解除考试锁定</title></head>
<body>
<form id="UnlockForm" method="post" runat="server">
<asp:Button id="Btnunlock" runat="server" Text="解除考试锁定" />
</form>
</body>
</html>
