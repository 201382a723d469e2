<%@ Page Language="C#" Inherits="bravania.Web.UnitManagePage" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head><title>单位管理</title>
<script type="text/javascript">
// A click on a unit shows its users on the right; the links below act on the chosen unit.
var unit = 0;
function show(page) { if (unit) frames["right"].location = page + "?id=" + unit; }
function choose(id) { unit = id; show("UserManagePage.aspx"); }
</script>
</head>
<body>
<table width="100%"><tr><td valign="top" width="300">
<form id="UnitForm" method="post" runat="server">
<iewc:TreeView id="UnitTree" runat="server" />
<p>名称或管理员 <input type="text" name="TBcr" /></p>
<p><input id="AddButton" type="button" runat="server" /> <input id="RenameButton" type="button" value="改名" runat="server" />
<input id="AdminButton" type="button" value="设为管理员" runat="server" /> <input id="btndel" type="button" value="删除" runat="server" /></p>
</form>
<p><a href="javascript:show('newuser.aspx')">添加用户</a> <a href="javascript:show('UserListPage.aspx')">考生名单</a></p>
</td><td valign="top"><iframe name="right" width="100%" height="600" frameborder="0"></iframe></td></tr></table>
</body>
</html>
