<%@ Page Language="C#" Inherits="bravania.Web.paperstru" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head><title>试卷结构</title></head>
<body>
<form id="StructureForm" method="post" runat="server">
<iewc:TreeView id="pTree" runat="server" />
</form>
</body>
</html>
