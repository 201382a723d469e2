<%@ Page Language="C#" Inherits="bravania.Web.ChangePasswordPage" %>
<html>
<head><title>修改密码</title></head>
<body>
<form id="PasswordForm" method="post" runat="server">
  <p>用户名 <input id="Txtboxid" type="text" runat="server" /></p>
  <p>原密码 <input id="OldPasswordBox" type="password" runat="server" /></p>
  <p>新密码 <input id="NewPasswordBox" type="password" runat="server" /></p>
  <p>确认新密码 <input id="NewPasswordConfirmBox" type="password" runat="server" /></p>
  <p><asp:Button id="SubmitButton" runat="server" Text="提交" /> <input id="ResetButton" type="reset" value="重置" runat="server" /></p>
</form>
</body>
</html>
