<%@ Page Language="C#" Inherits="bravania.Web.checkpaper" %>
<html>
<head><title>阅卷</title>
<script type="text/javascript" src="marking.js" charset="utf-8"></script>
</head>
<body onload="marking.check()">
<form id="CheckForm" method="post" runat="server">
<p>考生 <asp:Label id="lbtotal" runat="server" /> 人，本组待阅 <asp:Label id="lbchecked" runat="server" /> 份 <a href="javascript:marking.next()">取下一份试卷</a></p>
<input type="hidden" name="keypath" id="keypath" />
<div id="items"></div>
<p><input id="Button1" type="button" value="提交评分" runat="server" /></p>
</form>
</body>
</html>
