<%@ Page Language="C#" Inherits="bravania.Web.QuestionAddPage" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head><title>新建试卷</title>
<script type="text/javascript">
// A course chosen in the tree becomes the paper's course.
function selectkc(name, id) { document.getElementById("tbkc").value = id; document.getElementById("kcname").textContent = name; }
</script>
</head>
<body>
<form id="PaperForm" method="post" runat="server">
<p>标题 <input id="sjbt" type="text" size="60" runat="server" /></p>
<p>课程 <span id="kcname"></span><input type="hidden" name="tbkc" id="tbkc" /></p>
<iewc:TreeView id="kcTree" runat="server" />
<p>范围 <input id="mink" type="text" size="4" runat="server" /> - <input id="maxk" type="text" size="4" runat="server" /></p>
<p><asp:Button id="tj" runat="server" /> <input id="cz" type="reset" runat="server" /></p>
</form>
</body>
</html>
