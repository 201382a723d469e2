<%@ Page Language="C#" Inherits="bravania.Web.UnitTreePage" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head><title>题库管理</title>
<script type="text/javascript">
// Green courses (n = 1) are the user's own: their bank of the chosen type opens on the right, in its
// editor (stor<type>.aspx) where the type has one, else in the search.
var course = 0, editors = "0125";
function chosenType() { return document.getElementById("tx").value; }
function dplay(n) {
  var index = document.getElementById("NodeTree_selected").value;
  course = document.querySelector("#NodeTree a[data-index='" + index + "']").getAttribute("data-id");
  if (n == 1) edit("");
  else seek();
}
function edit(question) {
  if (editors.indexOf(chosenType()) < 0) seek();
  else frames["right"].location = "stor" + chosenType() + ".aspx?kd=" + course + (question ? "&td=" + question : "");
}
function seek() { if (course) { document.cookie = "tx=" + chosenType() + "; path=/"; frames["right"].location = "autogena.aspx?kd=" + course; } }
window.onload = function () {
  var query = new URLSearchParams(location.search);
  if (query.get("kd")) { course = query.get("kd"); document.getElementById("tx").value = query.get("tx"); edit(query.get("td")); }
};
</script>
</head>
<body>
<table width="100%"><tr><td valign="top" width="220">
<iewc:TreeView id="NodeTree" runat="server" />
<p>题型 <select id="tx"><option value="0">单选题</option><option value="1">多选题</option><option value="2">填空题</option><option value="3">判断题</option><option value="4">问答题</option><option value="5">语音辨析题</option><option value="8">阅读理解</option></select></p>
<p><a href="javascript:edit('')">编辑题库</a> <a href="javascript:seek()">查找试题</a></p>
</td><td valign="top"><iframe name="right" width="100%" height="600" frameborder="0"></iframe></td></tr></table>
</body>
</html>
