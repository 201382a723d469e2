<%@ Page Language="C#" Inherits="bravania.Web.examuserlist" %>
<html>
<head><title>考生</title></head>
<body>
<form id="CandidateForm" method="post" runat="server">
<asp:DataGrid id="dgallstud" runat="server" AutoGenerateColumns="true">
  <Columns>
    <asp:TemplateColumn HeaderText="选择"><ItemTemplate><input type="checkbox" name="select" value='<%# DataBinder.Eval(Container.DataItem, "用户名") %>' /></ItemTemplate></asp:TemplateColumn>
  </Columns>
</asp:DataGrid>
<p><input id="Btndel" type="button" value="删除所选考生" runat="server" /> <input id="ReexamButton" type="button" value="允许所选考生重考" runat="server" /></p>
</form>
</body>
</html>
