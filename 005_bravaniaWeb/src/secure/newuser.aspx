<%@ Page Language="C#" Inherits="bravania.Web.newuser" %>
<html>
<head><title>添加用户</title></head>
<body>
<form id="NewUserForm" method="post" runat="server">
  <p>用户名 <input type="text" name="TBuser" /></p>
  <p>密码 <asp:TextBox id="Tbpwd" runat="server" TextMode="Password" /></p>
  <p>姓名 <input type="text" name="Textboxnm" /> 手机 <input type="text" name="Textboxsj" /></p>
  <p>电子邮件 <input type="text" name="Textboxemail" /> 职务 <input type="text" name="Textboxzw" /></p>
  <p><input type="checkbox" name="CheckBoxcjks" />参加考试 <input type="checkbox" name="CheckBoxks" />考试管理 <input type="checkbox" name="CheckBoxzj" />组卷</p>
  <p><input id="btcr" type="button" value="添加" runat="server" /></p>
</form>
</body>
</html>
