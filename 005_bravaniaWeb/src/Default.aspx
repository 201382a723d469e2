<%@ Page Language="C#" Inherits="bravania.Web._Default" %>
<html>
<head><title>网络考试系统</title>
<script type="text/javascript">
// Shows the menu that menu.aspx gives for the signed-in user (or for a visitor).
function showMenu(nodes, parent) {
  var list = document.createElement("ul");
  for (var i = 0; i < nodes.length; i++) {
    if (nodes[i].nodeName != "menu") continue;
    var item = document.createElement("li");
    var link = document.createElement("a");
    link.setAttribute("href", nodes[i].getAttribute("url") || "#");
    if (nodes[i].getAttribute("image")) {
      var img = document.createElement("img");
      img.src = nodes[i].getAttribute("image");
      link.appendChild(img);
    }
    link.appendChild(document.createTextNode(nodes[i].getAttribute("caption")));
    item.appendChild(link);
    showMenu(nodes[i].childNodes, item);
    list.appendChild(item);
  }
  if (list.childNodes.length > 0) parent.appendChild(list);
}
window.onload = function () {
  var request = new XMLHttpRequest();
  request.open("GET", "menu.aspx", true);
  request.onload = function () { showMenu(request.responseXML.documentElement.childNodes, document.getElementById("menu")); };
  request.send();
};
</script>
</head>
<body>
<div id="menu"></div>
<h3><asp:Label id="lblexam" runat="server" /> <asp:Label id="TimeLabel" runat="server" /></h3>
<asp:DataList id="DataListzyb" runat="server">
  <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "用户名") %> <%# DataBinder.Eval(Container.DataItem, "姓名") %> <%# DataBinder.Eval(Container.DataItem, "成绩") %></ItemTemplate>
</asp:DataList>
<h3>考试通知</h3>
<asp:DataGrid id="ExamGrid" runat="server" AutoGenerateColumns="true" />
</body>
</html>
