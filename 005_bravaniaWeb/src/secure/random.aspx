<%@ Page Language="C#" Inherits="bravania.Web.random" %>
<html>
<head><title>随机练习</title>
<script type="text/javascript">
// The chosen kinds of question go into "mode" as "0,3,...".
function kinds() {
  var chosen = [], boxes = document.getElementsByName("kind");
  for (var i = 0; i < boxes.length; i++) if (boxes[i].checked) chosen.push(boxes[i].value);
  document.getElementById("mode").value = chosen.join(",");
}
</script>
</head>
<body>
<form id="RandomForm" method="post" runat="server" onsubmit="kinds()">
<input type="hidden" name="mode" id="mode" />
<table>
<tr><th></th><th>难度</th><th>范围</th><th>题数</th><th>每题分值</th></tr>
<tr><td><input type="checkbox" name="kind" value="0" />单选题</td><td><input name="Ddlnd0" value="-1" size="3" /></td><td><input name="mink0" size="3" />-<input name="maxk0" size="3" /></td><td><input name="total0" size="3" /></td><td><input name="source0" size="3" /></td></tr>
<tr><td><input type="checkbox" name="kind" value="1" />多选题</td><td><input name="Ddlnd1" value="-1" size="3" /></td><td><input name="mink1" size="3" />-<input name="maxk1" size="3" /></td><td><input name="total1" size="3" /></td><td><input name="source1" size="3" /></td></tr>
<tr><td><input type="checkbox" name="kind" value="2" />填空题</td><td><input name="Ddlnd2" value="-1" size="3" /></td><td><input name="mink2" size="3" />-<input name="maxk2" size="3" /></td><td><input name="total2" size="3" /></td><td><input name="source2" size="3" /></td></tr>
<tr><td><input type="checkbox" name="kind" value="3" />判断题</td><td><input name="Ddlnd3" value="-1" size="3" /></td><td><input name="mink3" size="3" />-<input name="maxk3" size="3" /></td><td><input name="total3" size="3" /></td><td><input name="source3" size="3" /></td></tr>
<tr><td><input type="checkbox" name="kind" value="4" />问答题</td><td><input name="Ddlnd4" value="-1" size="3" /></td><td><input name="mink4" size="3" />-<input name="maxk4" size="3" /></td><td><input name="total4" size="3" /></td><td><input name="source4" size="3" /></td></tr>
<tr><td><input type="checkbox" name="kind" value="5" />语音辨析题</td><td><input name="Ddlnd5" value="-1" size="3" /></td><td><input name="mink5" size="3" />-<input name="maxk5" size="3" /></td><td><input name="total5" size="3" /></td><td><input name="source5" size="3" /></td></tr>
</table>
<p><input id="Button1" type="submit" value="生成练习" runat="server" /></p>
</form>
</body>
</html>
