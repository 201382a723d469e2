<%@ Page Language="C#" Inherits="bravania.Web.kslist" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head><title>考生单位</title>
<script type="text/javascript">
// A unit of the exam shows its candidates.
function display(examid, unit) { location = "UserListPage.aspx?id=" + unit; }
</script>
</head>
<body>
<iewc:TreeView id="Treedw" runat="server" />
</body>
</html>
