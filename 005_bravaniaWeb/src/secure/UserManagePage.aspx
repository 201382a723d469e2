<%@ Page Language="C#" Inherits="bravania.Web.UserManagePage" %>
<html>
<head><title>用户管理</title></head>
<body>
<form id="UserForm" method="post" runat="server">
<asp:DataGrid id="DataGriduser" runat="server" DataSource='<%# DsUser1 %>' DataMember="dbo.alluser" DataKeyField="id"
  AutoGenerateColumns="false" AllowPaging="true" PageSize="20">
  <Columns>
    <asp:TemplateColumn HeaderText="选择"><ItemTemplate><input type="checkbox" name="select" value='<%# DataBinder.Eval(Container.DataItem, "id") %>' /></ItemTemplate></asp:TemplateColumn>
    <asp:EditCommandColumn EditText="编辑" UpdateText="保存" CancelText="取消" />
    <asp:BoundColumn DataField="id" HeaderText="用户名" ReadOnly="true" />
    <asp:TemplateColumn HeaderText="参加考试">
      <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "cjks") %></ItemTemplate>
      <EditItemTemplate> <asp:CheckBox id="cjks" runat="server" Checked='<%# DataBinder.Eval(Container.DataItem, "cjks") %>' /></EditItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="组卷">
      <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "zjgl") %></ItemTemplate>
      <EditItemTemplate> <asp:CheckBox id="zjgl" runat="server" Checked='<%# DataBinder.Eval(Container.DataItem, "zjgl") %>' /></EditItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="考试管理">
      <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "ksgl") %></ItemTemplate>
      <EditItemTemplate> <asp:CheckBox id="ksgl" runat="server" Checked='<%# DataBinder.Eval(Container.DataItem, "ksgl") %>' /></EditItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn DataField="tkgl" HeaderText="题库管理" ReadOnly="true" />
    <asp:BoundColumn DataField="kcgl" HeaderText="课程管理" ReadOnly="true" />
    <asp:TemplateColumn HeaderText="姓名">
      <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "name") %></ItemTemplate>
      <EditItemTemplate> <asp:TextBox id="name" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "name") %>' /></EditItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn DataField="dwmc" HeaderText="单位" ReadOnly="true" />
    <asp:TemplateColumn HeaderText="手机">
      <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "sj") %></ItemTemplate>
      <EditItemTemplate> <asp:TextBox id="sj" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "sj") %>' /></EditItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="电子邮件">
      <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "email") %></ItemTemplate>
      <EditItemTemplate> <asp:TextBox id="email" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "email") %>' /></EditItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="职务">
      <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "business") %></ItemTemplate>
      <EditItemTemplate> <asp:TextBox id="business" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "business") %>' /></EditItemTemplate>
    </asp:TemplateColumn>
  </Columns>
</asp:DataGrid>
<p><input id="btndel" type="button" value="删除所选用户" runat="server" /></p>
<p>新密码 <input type="password" name="pwd" /> <input id="btnpw" type="button" value="重设所选用户的密码" runat="server" /></p>
</form>
</body>
</html>
