// Marking pages. GroupCheckerAssignPage: the subjective questions of the exam's key (examkey.aspx)
// each get a group (keyid_<question>) and each group its checkers (ul_<group>), as groupassign.aspx
// and groupmem.aspx give them. checkpaper: the questions of the checker's group (checkrange.aspx) get
// a score field (score_<question>) beside the key and the candidate's answer (checkedpaper.aspx ->
// mykey.aspx); answers and keys of these questions are kept encoded (each character c as 65535 - c).
var marking = {
  exam: new URLSearchParams(location.search).get("id"),
  load: function (url, done) {
    var request = new XMLHttpRequest();
    request.open("GET", url, true);
    request.onload = function () { done(request.responseXML); };
    request.send();
  },
  decode: function (text) {
    return text.split(",").map(function (n) { return String.fromCharCode(65535 - Number(n)); }).join("");
  },
  values: function (xml, tag) {
    var found = [], rows = xml ? xml.getElementsByTagName(tag) : [];
    for (var i = 0; i < rows.length; i++) {
      var row = {};
      for (var c = rows[i].firstElementChild; c; c = c.nextElementSibling) row[c.nodeName] = c.textContent;
      found.push(row);
    }
    return found;
  },
  assign: function () {
    marking.load("examkey.aspx?id=" + marking.exam, function (key) {
      marking.load("groupassign.aspx?id=" + marking.exam, function (assigned) {
        var given = {};
        marking.values(assigned, "CheckPaper").forEach(function (r) { given[r.KeyId] = r.GroupNo; });
        var serials = key ? key.getElementsByTagName("QuestionSerial") : [], html = "";
        for (var i = 0; i < serials.length; i++) {
          var s = serials[i].textContent;
          if (s.charAt(0) != "e") continue;
          html += "<p>" + s + " 第 <input name='keyid_" + s + "' size='2' value='" + (given[s] || "1") + "' /> 组</p>";
        }
        document.getElementById("questions").innerHTML = html;
      });
    });
    marking.load("groupmem.aspx?id=" + marking.exam, function (groups) {
      var members = {};
      marking.values(groups, "group").forEach(function (r) { (members[r.groupNo] = members[r.groupNo] || []).push(r.userid); });
      var html = "";
      for (var g = 1; g <= 3; g++) html += "<p>第" + g + "组 <input name='ul_" + g + "' value='" + (members[g] || []).join(",") + "' /></p>";
      document.getElementById("groups").innerHTML = html;
    });
  },
  check: function () {
    marking.load("paper.aspx?id=" + marking.exam, function (paper) {
      var keypath = paper && paper.getElementsByTagName("keypath")[0];
      if (keypath) document.getElementById("keypath").value = keypath.textContent;
    });
    marking.load("checkrange.aspx?id=" + marking.exam, function (range) {
      marking.load("examkey.aspx?id=" + marking.exam, function (key) {
        var keys = {}, questions = key ? key.getElementsByTagName("TestQuestion") : [];
        for (var i = 0; i < questions.length; i++)
          keys[questions[i].getElementsByTagName("QuestionSerial")[0].textContent] = questions[i].getElementsByTagName("Key")[0];
        var html = "";
        marking.values(range, "CheckPaper").forEach(function (r) {
          var k = keys[r.KeyId];
          html += "<div><b>" + r.KeyId + "</b> 参考答案：" + (k ? marking.decode(k.textContent) + "（满分" + k.getAttribute("Point") + "）" : "") +
            "<br />考生答案：<span id='answer_" + r.KeyId + "'></span><br />得分 <input name='score_" + r.KeyId + "' size='4' /></div>";
        });
        document.getElementById("items").innerHTML = html;
      });
    });
  },
  next: function () {
    marking.load("checkedpaper.aspx?id=" + marking.exam + "&no=0&kp=" + encodeURIComponent(document.getElementById("keypath").value), function (answers) {
      if (!answers || answers.documentElement.nodeName != "KeyList") { alert("没有待批阅的试卷"); return; }
      var keys = answers.getElementsByTagName("StuKey");
      for (var i = 0; i < keys.length; i++) {
        var shown = document.getElementById("answer_" + keys[i].getAttribute("KeyId"));
        if (shown) shown.textContent = marking.decode(keys[i].textContent);
      }
    });
  }
};
