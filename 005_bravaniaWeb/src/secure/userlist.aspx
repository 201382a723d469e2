<%@ Page Language="C#" Inherits="bravania.Web.userlist" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head><title>单位</title>
<script type="text/javascript">
// A click on a unit shows its users on the right; the links below act on the chosen unit.
var unit = 0;
function show(page) { if (unit) parent.frames["right"].location = page + "?id=" + unit; }
document.onclick = function (e) {
  var id = e.target.getAttribute && e.target.getAttribute("data-id");
  if (id) { unit = id; show("UserManagePage.aspx"); }
};
</script>
</head>
<body>
<iewc:TreeView id="Treedw" runat="server" />
<p><a href="javascript:show('newuser.aspx')">添加用户</a> <a href="javascript:show('UserListPage.aspx')">考生名单</a></p>
</body>
</html>
