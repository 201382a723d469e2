<%@ Page Language="C#" Inherits="bravania.Web.stor0" %>
<html>
<head><title>单选题</title></head>
<body>
<form id="BankForm" method="post" runat="server">
<asp:Label id="Lblep" runat="server" /><span id="span1" runat="server"></span>
<p><select name="Tbmode" id="Tbmode"><option value="insert">新增</option><option value="edit">修改</option></select></p>
<p>题目 <textarea name="tbnr" id="tbnr" rows="3" cols="60"></textarea></p>
<p>A <input name="tbnra" id="tbnra" /> B <input name="tbnrb" id="tbnrb" /> C <input name="tbnrc" id="tbnrc" /></p>
<p>D <input name="tbnrd" id="tbnrd" /> E <input name="tbnre" id="tbnre" /> F <input name="tbnrf" id="tbnrf" /></p>
<p>答案 <input type="radio" name="key" value="a" />A <input type="radio" name="key" value="b" />B <input type="radio" name="key" value="c" />C
<input type="radio" name="key" value="d" />D <input type="radio" name="key" value="e" />E <input type="radio" name="key" value="f" />F</p>
<p>范围 <asp:TextBox id="tbmink" runat="server" Columns="4" /> - <asp:TextBox id="MaxKeyBox" runat="server" Columns="4" /></p>
<p><asp:Button id="SubmitButton" runat="server" Text="保存" /> <asp:Button id="Btndel" runat="server" Text="删除" /></p>
</form>
<script type="text/javascript" src="bank.js"></script>
</body>
</html>
