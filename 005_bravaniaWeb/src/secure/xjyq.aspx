<%@ Page Language="C#" Inherits="bravania.Web.PaperThemeAddPage" %>
<html>
<head><title>新题型</title></head>
<body>
<form id="ThemeForm" method="post" runat="server">
<p>题型 <select name="dtmode"><option value="0">单选题</option><option value="1">多选题</option><option value="2">填空题</option><option value="3">判断题</option>
<option value="4">问答题</option><option value="5">语音辨析题</option><option value="8">阅读理解</option></select></p>
<p>要求 <textarea name="tmyq" rows="3" cols="60"></textarea></p>
<p><input id="Submit1" type="button" value="添加" runat="server" /></p>
</form>
</body>
</html>
