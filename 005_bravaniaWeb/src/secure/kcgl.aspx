<%@ Page Language="C#" Inherits="bravania.Web.CourseManagePage" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head><title>课程管理</title>
<script type="text/javascript">
// A course without sub-courses (n = 1) may be deleted.
function dplay(n) { document.getElementById("btndel").disabled = (n != 1); }
</script>
</head>
<body>
<form id="CourseForm" method="post" runat="server">
<iewc:TreeView id="CourseTree" runat="server" />
<p>名称或管理员 <input type="text" name="TBcr" /></p>
<p><input id="AddButton" type="button" runat="server" /> <input id="RenameButton" type="button" value="改名" runat="server" />
<input id="AdminButton" type="button" value="设为管理员" runat="server" /> <input id="btndel" type="button" value="删除" runat="server" /></p>
<p><a href="../media.htm">课程媒体</a></p>
</form>
</body>
</html>
