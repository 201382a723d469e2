<%@ Page Language="C#" Inherits="bravania.Web.PaperEditPage2" %>
<html>
<head><title>多选题</title></head>
<body>
<form id="PaperForm" method="post" runat="server">
<h3><asp:Label id="Lbltitle" runat="server" /></h3>
<p><asp:Label id="Lbltimu" runat="server" /> <asp:Button id="EditButton" runat="server" Text="修改要求" /> <asp:Button id="Btndeltheme" runat="server" Text="删除本节" /></p>
<asp:Label id="Lblep" runat="server" /><span id="span1" runat="server"></span>
<p><select name="Tbmode" id="Tbmode"><option value="insert">新增</option><option value="edit">修改</option></select></p>
<p>题目 <textarea name="tbnr" id="tbnr" rows="3" cols="60"></textarea></p><p>A <input name="tbnra" id="tbnra" /> B <input name="tbnrb" id="tbnrb" /> C <input name="tbnrc" id="tbnrc" /></p>
<p>D <input name="tbnrd" id="tbnrd" /> E <input name="tbnre" id="tbnre" /> F <input name="tbnrf" id="tbnrf" /></p><p>答案 <input type="checkbox" name="key" value="a" />A <input type="checkbox" name="key" value="b" />B <input type="checkbox" name="key" value="c" />C <input type="checkbox" name="key" value="d" />D <input type="checkbox" name="key" value="e" />E <input type="checkbox" name="key" value="f" />F</p>
<p> 分值 <asp:TextBox id="TextBoxfz" runat="server" Columns="8" /> <asp:Button id="SubmitButton" runat="server" Text="保存" /> <asp:Button id="Btndel" runat="server" Text="删除试题" /></p>
<p>本节每题分值 <asp:TextBox id="UpdateScoreBox" runat="server" Columns="4" /> <asp:Button id="UpdateScoreButton" runat="server" Text="统一分值" /></p>
<p>从题库抽取 <asp:TextBox id="QuestionCountBox" runat="server" Columns="4" /> 道 难度 <asp:DropDownList id="ThemeDropDown" runat="server"><asp:ListItem>0</asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem></asp:DropDownList> <asp:Button id="Btncreat" runat="server" Text="抽题" /></p>
</form>
<script type="text/javascript" src="paper.js"></script>
</body>
</html>
