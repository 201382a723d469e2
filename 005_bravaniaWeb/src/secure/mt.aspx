<%@ Page Language="C#" Inherits="bravania.Web.MediaUploadPage" %>
<html>
<head><title>课程媒体</title>
<script type="text/javascript">
// Copies the address of a listed or uploaded file, to be pasted into a question.
function cobylink(item) {
  var url = item.href || item.src;
  if (navigator.clipboard) navigator.clipboard.writeText(url); else window.prompt("", url);
}
window.onload = function () {
  var anchors = document.querySelectorAll("a[name]");
  for (var i = 0; i < anchors.length; i++) window[anchors[i].name] = anchors[i];
};
</script>
</head>
<body>
<form id="Form1" method="post" enctype="multipart/form-data" runat="server">
  <p>文件 <input id="Fpath" type="file" runat="server" /> 文件名 <asp:TextBox id="FileNameBox" runat="server" /> <asp:Button id="Button1" runat="server" Text="上传" /></p>
  <p><span id="Span1" runat="server"></span></p>
  <p><asp:Button id="ImageButton" runat="server" Text="图片" /> <asp:Button id="CartoonButton" runat="server" Text="动画" />
  <asp:Button id="AudioButton" runat="server" Text="声音" /> <asp:Button id="Btnmovie" runat="server" Text="影视" /></p>
  <asp:Label id="FileListLabel" runat="server" EnableViewState="false" />
</form>
</body>
</html>
