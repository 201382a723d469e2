<%@ Page Language="C#" Inherits="bravania.Web.CourseTreePage" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head><title>课程</title></head>
<body>
<form id="Form1" method="post" runat="server">
<iewc:TreeView id="kcTree" runat="server" />
</form>
</body>
</html>
