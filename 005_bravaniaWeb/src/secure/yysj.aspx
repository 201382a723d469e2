<%@ Page Language="C#" Inherits="bravania.Web.PaperListPage" %>
<html>
<head><title>已有试卷</title></head>
<body>
<form id="PaperListForm" method="post" runat="server">
<asp:DataGrid id="DataGrid1" runat="server" DataSource='<%# DsPaper1 %>' DataMember="exam_paper" DataKeyField="id"
  AutoGenerateColumns="false" AllowPaging="true" PageSize="20">
  <Columns>
    <asp:BoundColumn DataField="id" HeaderText="编号" />
    <asp:BoundColumn DataField="biaoti" HeaderText="标题" />
    <asp:BoundColumn DataField="creat_time" HeaderText="创建时间" />
    <asp:ButtonColumn CommandName="Select" Text="编辑" />
    <asp:ButtonColumn CommandName="xml" Text="导出为自测试卷" />
    <asp:ButtonColumn CommandName="Delete" Text="删除" />
  </Columns>
</asp:DataGrid>
</form>
</body>
</html>
