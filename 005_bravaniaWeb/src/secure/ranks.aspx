<%@ Page Language="C#" Inherits="bravania.Web.ranks" %>
<html>
<head><title>随机考试</title>
<script type="text/javascript">
// The plan of the random exam: <random subject="course"><item mode mink maxk total difficulty source/>...</random>
function plan() {
  var xml = "<random subject='" + document.getElementById("subject").value + "'>";
  var rows = document.querySelectorAll("tr.kind");
  for (var i = 0; i < rows.length; i++) {
    var v = function (n) { return rows[i].querySelector("[name=" + n + "]").value; };
    if (rows[i].querySelector("[name=use]").checked)
      xml += "<item mode='" + rows[i].getAttribute("data-mode") + "' mink='" + v("mink") + "' maxk='" + v("maxk") + "' total='" + v("total") + "' difficulty='" + v("difficulty") + "' source='" + v("source") + "' />";
  }
  document.getElementById("ranxml").value = xml + "</random>";
}
</script>
</head>
<body>
<form id="RandomExamForm" method="post" runat="server">
<p>单位 <asp:Label id="PathLabel" runat="server" /></p>
<p>考试代号 <input type="text" name="examid" /> 课程编号 <input type="text" id="subject" /></p>
<input type="hidden" name="ranxml" id="ranxml" />
<table>
<tr><th></th><th>难度</th><th>范围</th><th>题数</th><th>每题分值</th></tr>
<tr class="kind" data-mode="0"><td><input type="checkbox" name="use" />单选题</td><td><input name="difficulty" value="-1" size="3" /></td><td><input name="mink" size="3" />-<input name="maxk" size="3" /></td><td><input name="total" size="3" /></td><td><input name="source" size="3" /></td></tr>
<tr class="kind" data-mode="1"><td><input type="checkbox" name="use" />多选题</td><td><input name="difficulty" value="-1" size="3" /></td><td><input name="mink" size="3" />-<input name="maxk" size="3" /></td><td><input name="total" size="3" /></td><td><input name="source" size="3" /></td></tr>
<tr class="kind" data-mode="2"><td><input type="checkbox" name="use" />填空题</td><td><input name="difficulty" value="-1" size="3" /></td><td><input name="mink" size="3" />-<input name="maxk" size="3" /></td><td><input name="total" size="3" /></td><td><input name="source" size="3" /></td></tr>
<tr class="kind" data-mode="3"><td><input type="checkbox" name="use" />判断题</td><td><input name="difficulty" value="-1" size="3" /></td><td><input name="mink" size="3" />-<input name="maxk" size="3" /></td><td><input name="total" size="3" /></td><td><input name="source" size="3" /></td></tr>
<tr class="kind" data-mode="5"><td><input type="checkbox" name="use" />语音辨析题</td><td><input name="difficulty" value="-1" size="3" /></td><td><input name="mink" size="3" />-<input name="maxk" size="3" /></td><td><input name="total" size="3" /></td><td><input name="source" size="3" /></td></tr>
</table>
<p>开考时间 <asp:TextBox id="StartTimeBox" runat="server" />
<asp:RequiredFieldValidator id="Requiredfieldvalidator3" runat="server" ControlToValidate="StartTimeBox" ErrorMessage="请输入开考时间" /></p>
<p>考试时长（分钟） <asp:TextBox id="TextBoxkssj" runat="server" Columns="4" /></p>
<p>考号 <input type="text" name="kh1" /> - <input type="text" name="kh2" />
单双号 <select name="dsh"><option value="">全部</option><option value="1">单号</option><option value="2">双号</option></select>
<input type="checkbox" name="local" />只限本单位 <asp:CheckBox id="CheckBoxxs" runat="server" Text="交卷后显示成绩" /></p>
<p><input id="btnsave" type="submit" value="安排考试" runat="server" /> 考生人数 <asp:Label id="Lblyx" runat="server" /></p>
</form>
<script type="text/javascript">
// The validators' onsubmit takes the form's own place, so the plan is made by a listener.
document.getElementById("RandomExamForm").addEventListener("submit", plan);
</script>
</body>
</html>
