<%@ Page Language="C#" Inherits="bravania.Web.logon" %>
<html>
<head><title>登录</title></head>
<body>
<form id="LogonForm" method="post" runat="server">
  <p>用户名 <input id="UserNameInput" type="text" runat="server" />
  <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="UserNameInput" ErrorMessage="请输入用户名" Display="None" /></p>
  <p>密码 <input id="PasswordInput" type="password" runat="server" />
  <asp:RequiredFieldValidator id="RequiredFieldValidator2" runat="server" ControlToValidate="PasswordInput" ErrorMessage="请输入密码" Display="None" /></p>
  <p><asp:Button id="SubmitButton" runat="server" /> <input id="ResetInput" type="reset" runat="server" /></p>
  <asp:Label id="MismatchLabel" runat="server" Visible="false" ForeColor="Red">用户名或密码错误</asp:Label>
  <asp:ValidationSummary id="ValidationSummary1" runat="server" />
</form>
</body>
</html>
