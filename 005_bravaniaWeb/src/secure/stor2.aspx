<%@ Page Language="C#" Inherits="bravania.Web.stor2" %>
<html>
<head><title>填空题</title></head>
<body>
<form id="BankForm" method="post" runat="server">
<asp:Label id="Lblep" runat="server" /><span id="span1" runat="server"></span>
<p><select name="Tbmode" id="Tbmode"><option value="insert">新增</option><option value="edit">修改</option></select></p>
<p>题目（答案写在括号里） <textarea name="tbnr" id="tbnr" rows="3" cols="60"></textarea></p>
<p>规则一 <asp:DropDownList id="RuleTypeList1" runat="server"><asp:ListItem Value="0">无</asp:ListItem><asp:ListItem Value="1">多答案</asp:ListItem><asp:ListItem Value="2">答案不得重复</asp:ListItem><asp:ListItem Value="3">连环答案</asp:ListItem></asp:DropDownList>
适用于第 <asp:TextBox id="NumberBox1" runat="server" Columns="6" /> 个空 答案列表 <asp:TextBox id="KeywordBox1" runat="server" TextMode="MultiLine" /></p>
<p>规则二 <asp:DropDownList id="RuleTypeList2" runat="server"><asp:ListItem Value="0">无</asp:ListItem><asp:ListItem Value="1">多答案</asp:ListItem><asp:ListItem Value="2">答案不得重复</asp:ListItem><asp:ListItem Value="3">连环答案</asp:ListItem></asp:DropDownList>
适用于第 <asp:TextBox id="NumberBox2" runat="server" Columns="6" /> 个空 答案列表 <asp:TextBox id="KeywordBox2" runat="server" TextMode="MultiLine" /></p>
<p>规则三 <asp:DropDownList id="RuleTypeList3" runat="server"><asp:ListItem Value="0">无</asp:ListItem><asp:ListItem Value="1">多答案</asp:ListItem><asp:ListItem Value="2">答案不得重复</asp:ListItem><asp:ListItem Value="3">连环答案</asp:ListItem></asp:DropDownList>
适用于第 <asp:TextBox id="NumberBox3" runat="server" Columns="6" /> 个空 答案列表 <asp:TextBox id="KeywordBox3" runat="server" TextMode="MultiLine" /></p>
<p>范围 <asp:TextBox id="tbmink" runat="server" Columns="4" /> - <asp:TextBox id="MaxScoreBox" runat="server" Columns="4" /></p>
<p><asp:Button id="SaveButton" runat="server" Text="保存" /> <asp:Button id="Btndel" runat="server" Text="删除" /></p>
</form>
<script type="text/javascript" src="bank.js"></script>
</body>
</html>
