<%@ Page Language="C#" Inherits="bravania.Web.ExamPaperListPage" %>
<html>
<head><title>安排考试</title></head>
<body>
<form id="ExamForm" method="post" runat="server">
<p>单位 <asp:Label id="lbkcml" runat="server" /></p>
<asp:DataGrid id="DataGrid1" runat="server" DataSource='<%# DsPaper1 %>' DataMember="exam_paper" AutoGenerateColumns="false"
  AllowPaging="true" PageSize="20" SelectedItemStyle-BackColor="#ffff99">
  <Columns>
    <asp:BoundColumn DataField="id" HeaderText="编号" />
    <asp:BoundColumn DataField="biaoti" HeaderText="试卷" />
    <asp:BoundColumn DataField="creat_time" HeaderText="创建时间" />
    <asp:ButtonColumn CommandName="Select" Text="选择" />
  </Columns>
</asp:DataGrid>
<p>考试代号 <asp:TextBox id="TextBoxid" runat="server" /></p>
<p>开考时间 <asp:TextBox id="TextBoxkksj" runat="server" />
<asp:RequiredFieldValidator id="Requiredfieldvalidator3" runat="server" ControlToValidate="TextBoxkksj" ErrorMessage="请输入开考时间" /></p>
<p>考试时长（分钟） <asp:TextBox id="TextBoxkssj" runat="server" Columns="4" />
<asp:CompareValidator id="CompareValidator1" runat="server" ControlToValidate="TextBoxkssj" Operator="DataTypeCheck" Type="Integer" ErrorMessage="时长须为整数" /></p>
<p>考号 <input type="text" name="kh1" /> - <input type="text" name="kh2" />
单双号 <select name="dsh"><option value="">全部</option><option value="1">单号</option><option value="2">双号</option></select>
<input type="checkbox" name="local" />只限本单位 <asp:CheckBox id="CheckBoxxs" runat="server" Text="交卷后显示成绩" /></p>
<p><asp:Button id="Button1" runat="server" Text="安排考试" /> 考生人数 <asp:Label id="Lblyx" runat="server" /></p>
</form>
</body>
</html>
