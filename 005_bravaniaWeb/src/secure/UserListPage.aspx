<%@ Page Language="C#" Inherits="bravania.Web.UserListPage" %>
<html>
<head><title>考生名单</title></head>
<body>
<asp:DataGrid id="DataGriduser" runat="server" AutoGenerateColumns="true" />
</body>
</html>
