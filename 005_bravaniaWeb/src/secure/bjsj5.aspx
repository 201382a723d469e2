<%@ Page Language="C#" Inherits="bravania.Web.PaperEditPage4" %>
<html>
<head><title>语音辨析题</title></head>
<body>
<form id="PaperForm" method="post" runat="server">
<h3><asp:Label id="Lbltitle" runat="server" /></h3>
<p><asp:Label id="Lbltimu" runat="server" /> <asp:Button id="Btnxg" runat="server" Text="修改要求" /> <asp:Button id="Btndeltheme" runat="server" Text="删除本节" /></p>
<asp:Label id="Lblep" runat="server" /><span id="span1" runat="server"></span>
<p><select name="Tbmode" id="Tbmode"><option value="insert">新增</option><option value="edit">修改</option></select></p>
<p>A <input name="tbnra" id="tbnra" /> B <input name="tbnrb" id="tbnrb" /> C <input name="tbnrc" id="tbnrc" /> D <input name="tbnrd" id="tbnrd" /></p>
<p>答案 <input type="radio" name="key" value="a" />A <input type="radio" name="key" value="b" />B <input type="radio" name="key" value="c" />C <input type="radio" name="key" value="d" />D</p>
<p> 分值 <asp:TextBox id="TextBoxfz" runat="server" Columns="8" /> <asp:Button id="Bttj" runat="server" Text="保存" /> <asp:Button id="Btndel" runat="server" Text="删除试题" /></p>
<p>本节每题分值 <asp:TextBox id="Tbfz" runat="server" Columns="4" /> <asp:Button id="Btnupp" runat="server" Text="统一分值" /></p>
<p>从题库抽取 <asp:TextBox id="Tbzdsl" runat="server" Columns="4" /> 道 难度 <asp:DropDownList id="Ddlnd" runat="server"><asp:ListItem>0</asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem></asp:DropDownList> <asp:Button id="Btncreat" runat="server" Text="抽题" /></p>
</form>
<script type="text/javascript" src="paper.js"></script>
</body>
</html>
