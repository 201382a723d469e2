<%@ Page Language="C#" Inherits="bravania.Web.mysms" %>
<html>
<head><title>系统消息</title></head>
<body>
<p><span id="notread" runat="server" onclick="location='mysms.aspx'">未读消息</span> <span id="readed" runat="server" onclick="location='mysms.aspx?rd=1'">已读消息</span></p>
<asp:DataGrid id="dgNotReadSms" runat="server" DataSource='<%# ds %>' DataMember="Smses" AutoGenerateColumns="false">
  <Columns>
    <asp:BoundColumn DataField="fromUid" HeaderText="发送人" />
    <asp:BoundColumn DataField="msg" HeaderText="内容" />
    <asp:BoundColumn DataField="sendTime" HeaderText="时间" />
    <asp:HyperLinkColumn Text="删除" DataNavigateUrlField="id" DataNavigateUrlFormatString="mysms.aspx?dl={0}" />
  </Columns>
</asp:DataGrid>
</body>
</html>
