<%@ Page Language="C#" Inherits="bravania.Web.subjectTree" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head><title>科目</title></head>
<body>
<iewc:TreeView id="SubjectTreeView" runat="server" />
</body>
</html>
