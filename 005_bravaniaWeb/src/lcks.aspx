<%@ Page Language="C#" Inherits="bravania.Web.ExamListPage2" %>
<html>
<head><title>考试成绩</title></head>
<body>
<form id="ExamsForm" method="post" runat="server">
<asp:DataGrid id="DataGrid2" runat="server" DataKeyField="代号" AutoGenerateColumns="true">
  <Columns><asp:ButtonColumn CommandName="Select" Text="成绩" /></Columns>
</asp:DataGrid>
</form>
</body>
</html>
