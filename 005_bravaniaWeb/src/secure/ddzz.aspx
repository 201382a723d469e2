<%@ Page Language="C#" Inherits="bravania.Web.ExamManagePage" %>
<html>
<head><title>我安排的考试</title></head>
<body>
<form id="ExamListForm" method="post" runat="server">
<asp:DataGrid id="DataGrid2" runat="server" DataSource='<%# DsExam1 %>' DataMember="dbo.allexam" DataKeyField="dh"
  AutoGenerateColumns="false" AllowPaging="true" PageSize="20">
  <Columns>
    <asp:BoundColumn DataField="dh" HeaderText="考试代号" ReadOnly="true" />
    <asp:BoundColumn DataField="kksj" HeaderText="开考时间" />
    <asp:BoundColumn DataField="jssj" HeaderText="结束时间" />
    <asp:BoundColumn DataField="sc" HeaderText="时长" ReadOnly="true" />
    <asp:EditCommandColumn EditText="修改时间" UpdateText="保存" CancelText="取消" />
    <asp:ButtonColumn CommandName="Delete" Text="删除" />
  </Columns>
</asp:DataGrid>
</form>
</body>
</html>
