<%@ Page Language="C#" Inherits="bravania.Web.CourseTreePage2" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head><title>选择课程</title>
<script type="text/javascript">
// A chosen course opens its random practice paper.
function display(id) { location = "random.aspx?id=" + id; }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<iewc:TreeView id="kcTree" runat="server" />
</form>
</body>
</html>
