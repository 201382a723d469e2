<%@ Page Language="C#" Inherits="bravania.Web.CommentPage" %>
<html>
<head><title>修改要求</title></head>
<body>
<form id="CommentForm" method="post" runat="server">
<p>第 <asp:Label id="PaperNoLabel" runat="server" /> 节 现在的要求 <asp:TextBox id="CommentBox" runat="server" ReadOnly="true" Columns="60" /></p>
<p>新要求 <textarea name="Tbtmyq" id="Tbtmyq" rows="3" cols="60"></textarea></p>
<p><asp:Button id="SubmitButton" runat="server" Text="保存" /> <asp:Button id="Btncan" runat="server" Text="取消" /></p>
</form>
<script type="text/javascript">document.getElementById("Tbtmyq").value = document.getElementById("CommentBox").value;</script>
</body>
</html>
