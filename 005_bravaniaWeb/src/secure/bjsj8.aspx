<%@ Page Language="C#" Inherits="bravania.Web.PaperQuestionPage2" %>
<html>
<head><title>阅读理解</title></head>
<body>
<form id="PaperForm" method="post" runat="server">
<h3><asp:Label id="Lbltitle" runat="server" /></h3>
<p><asp:Label id="Lbltimu" runat="server" /> <asp:Button id="EditButton" runat="server" Text="修改要求" /> <asp:Button id="Btndeltheme" runat="server" Text="删除本节" /></p>
<asp:Label id="Lblep" runat="server" /><span id="span1" runat="server"></span>
<p><select name="Tbmode" id="Tbmode"><option value="insert">新增</option><option value="edit">修改</option></select></p>
<p>短文 <textarea name="tbnr" id="tbnr" rows="8" cols="60"></textarea></p>
<p> <asp:Button id="SubmitButton" runat="server" Text="保存" /> <asp:Button id="Btndel" runat="server" Text="删除试题" /></p>
<p>从题库抽取 <asp:TextBox id="QuestionCountBox" runat="server" Columns="4" /> 道 <asp:Button id="Btncreat" runat="server" Text="抽题" /></p>
</form>
<script type="text/javascript" src="paper.js"></script>
</body>
</html>
