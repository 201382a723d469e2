<%@ Page Language="C#" Inherits="bravania.Web.ScoreList" %>
<html>
<head><title>成绩单</title></head>
<body>
<h3>考试 <asp:Label id="Lblexamid" runat="server" /> 成绩</h3>
<asp:DataGrid id="DataGrid1" runat="server" AutoGenerateColumns="true" />
</body>
</html>
