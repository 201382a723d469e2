<%@ Page Language="C#" Inherits="bravania.Web.ExamListPage" %>
<html>
<head><title>参加考试</title></head>
<body>
<form id="ExamListForm" method="post" runat="server">
<asp:DataGrid id="DataGrid1" runat="server" AutoGenerateColumns="true">
  <Columns><asp:ButtonColumn CommandName="Select" Text="开始考试" /></Columns>
</asp:DataGrid>
</form>
</body>
</html>
