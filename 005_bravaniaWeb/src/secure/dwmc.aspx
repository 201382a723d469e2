<%@ Page Language="C#" Inherits="bravania.Web.UnitNamePage" %>
<html>
<head><title>注册</title></head>
<body>
<form id="UnitForm" method="post" runat="server">
  <p>单位名称 <asp:Label id="UnitNameLabel" runat="server" /></p>
  <p>机器序列号 <asp:Label id="Lblserial" runat="server" /></p>
  <p>新名称 <asp:TextBox id="UnitNameTextBox" runat="server" /> <asp:Button id="Buttongg" runat="server" Text="更改" /></p>
</form>
</body>
</html>
