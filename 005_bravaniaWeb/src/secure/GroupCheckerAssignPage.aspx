<%@ Page Language="C#" Inherits="bravania.Web.GroupCheckerAssignPage" %>
<html>
<head><title>分配阅卷</title>
<script type="text/javascript" src="marking.js" charset="utf-8"></script>
</head>
<body onload="marking.assign()">
<form id="AssignForm" method="post" runat="server">
<h3>主观题由哪一组批阅</h3>
<div id="questions"></div>
<h3>各组阅卷人（用户名，以逗号分隔）</h3>
<div id="groups"></div>
<p><input id="btnconfirm" type="button" value="确定" runat="server" /></p>
</form>
</body>
</html>
