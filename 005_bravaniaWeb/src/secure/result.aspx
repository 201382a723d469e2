<%@ Page Language="C#" Inherits="bravania.Web.result" %>
<html>
<head><title>查找结果</title></head>
<body>
<form id="ResultForm" method="post" runat="server">
<h3><asp:Label id="TypeLabel" runat="server" /></h3>
<asp:CheckBoxList id="Cblseek" runat="server" />
<p><asp:LinkButton id="PrevPageButton" runat="server" Text="上一页" /> <asp:LinkButton id="NextPageButton" runat="server" Text="下一页" /></p>
<p>每题分值 <asp:TextBox id="ScoreTextBox" runat="server" Columns="4" /> <asp:Button id="Button1" runat="server" Text="加入试卷" /></p>
</form>
</body>
</html>
