<%@ Page Language="C#" Inherits="bravania.Web.EditPaperPage" %>
<html>
<head><title>填空题</title></head>
<body>
<form id="PaperForm" method="post" runat="server">
<h3><asp:Label id="Lbltitle" runat="server" /></h3>
<p><asp:Label id="Lbltimu" runat="server" /> <asp:Button id="ModifyButton" runat="server" Text="修改要求" /> <asp:Button id="Btndeltheme" runat="server" Text="删除本节" /></p>
<asp:Label id="Lblep" runat="server" /><span id="span1" runat="server"></span>
<p><select name="Tbmode" id="Tbmode"><option value="insert">新增</option><option value="edit">修改</option></select></p>
<p>题目（答案写在括号里） <textarea name="tbnr" id="tbnr" rows="3" cols="60"></textarea></p>
<p>规则一 <asp:DropDownList id="RuleType1List" runat="server"><asp:ListItem Value="0">无</asp:ListItem><asp:ListItem Value="1">多答案</asp:ListItem><asp:ListItem Value="2">答案不得重复</asp:ListItem><asp:ListItem Value="3">连环答案</asp:ListItem></asp:DropDownList>
适用于第 <asp:TextBox id="QuestionNumbers1" runat="server" Columns="6" /> 个空 答案列表 <asp:TextBox id="Keyword1" runat="server" TextMode="MultiLine" /></p>
<p>规则二 <asp:DropDownList id="RuleType2List" runat="server"><asp:ListItem Value="0">无</asp:ListItem><asp:ListItem Value="1">多答案</asp:ListItem><asp:ListItem Value="2">答案不得重复</asp:ListItem><asp:ListItem Value="3">连环答案</asp:ListItem></asp:DropDownList>
适用于第 <asp:TextBox id="QuestionNumbers2" runat="server" Columns="6" /> 个空 答案列表 <asp:TextBox id="Keyword2" runat="server" TextMode="MultiLine" /></p>
<p>规则三 <asp:DropDownList id="RuleType3List" runat="server"><asp:ListItem Value="0">无</asp:ListItem><asp:ListItem Value="1">多答案</asp:ListItem><asp:ListItem Value="2">答案不得重复</asp:ListItem><asp:ListItem Value="3">连环答案</asp:ListItem></asp:DropDownList>
适用于第 <asp:TextBox id="QuestionNumbers3" runat="server" Columns="6" /> 个空 答案列表 <asp:TextBox id="Keyword3" runat="server" TextMode="MultiLine" /></p>

<p> 分值 <asp:TextBox id="TextBoxfz" runat="server" Columns="8" /> <asp:Button id="SubmitButton" runat="server" Text="保存" /> <asp:Button id="Btndel" runat="server" Text="删除试题" /></p>
<p>本节每题分值 <asp:TextBox id="PointsBox" runat="server" Columns="4" /> <asp:Button id="UpdatePointsButton" runat="server" Text="统一分值" /></p>
<p>从题库抽取 <asp:TextBox id="GenerateCountBox" runat="server" Columns="4" /> 道 难度 <asp:DropDownList id="DifficultyList" runat="server"><asp:ListItem>0</asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem></asp:DropDownList> <asp:Button id="Btncreat" runat="server" Text="抽题" /></p>
</form>
<script type="text/javascript" src="paper.js"></script>
</body>
</html>
