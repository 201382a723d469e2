// The exam form of 4.xsl and r4.xsl: question text is shown as the HTML it holds (fill-in blanks are
// inputs), multiple-choice letters are joined ("ac"), answers of the encoded kinds are sent as the
// key file holds them (each character c as 65535 - c, comma-separated). Only a sitting (jxks.aspx)
// keeps its clock and buttons and is handed in when its time runs out (countdown.aspx); self-test and
// practice papers are answered on screen.
var exam = {
  encoded: "",
  start: function (encoded) {
    exam.encoded = encoded;
    var html = document.querySelectorAll("span.html");
    for (var i = 0; i < html.length; i++) html[i].innerHTML = html[i].textContent;
    if (/\/jxks\.aspx$/i.test(location.pathname)) { exam.tick(); return; }
    var sitting = document.querySelectorAll(".sitting");
    for (var j = 0; j < sitting.length; j++) sitting[j].parentNode.removeChild(sitting[j]);
  },
  tick: function () {
    var request = new XMLHttpRequest();
    request.open("GET", "countdown.aspx", true);
    request.onload = function () {
      var time = request.responseXML && request.responseXML.documentElement;
      if (!time) return;
      var left = (Number(time.getElementsByTagName("EndTime")[0].textContent) - Number(time.getElementsByTagName("ServerTime")[0].textContent)) / 1e7;
      if (left <= 0) { exam.send("sm"); return; }
      document.getElementById("remaining").textContent = Math.floor(left / 60) + "分" + Math.floor(left % 60) + "秒";
      setTimeout(exam.tick, 1000);
    };
    request.send();
  },
  encode: function (text) {
    var codes = [];
    for (var i = 0; i < text.length; i++) codes.push(65535 - text.charCodeAt(i));
    return codes.join(",");
  },
  send: function (op) {
    var form = document.getElementById("answers");
    var letters = form.querySelectorAll("input.letters");
    for (var i = 0; i < letters.length; i++) {
      var boxes = form.querySelectorAll("input." + letters[i].name + ":checked"), joined = "";
      for (var j = 0; j < boxes.length; j++) joined += boxes[j].value;
      letters[i].value = joined;
    }
    var sent = document.createElement("form");
    sent.method = "post";
    sent.action = "submit.aspx?op=" + op;
    var fields = form.elements;
    for (var k = 0; k < fields.length; k++) {
      var f = fields[k];
      if (!f.name || ((f.type == "radio" || f.type == "checkbox") && !f.checked)) continue;
      var value = f.value;
      if (f.name != "_keyp" && value != "" && exam.encoded.indexOf(f.name.charAt(0)) >= 0) value = exam.encode(value);
      var copy = document.createElement("input");
      copy.type = "hidden";
      copy.name = f.name;
      copy.value = value;
      sent.appendChild(copy);
    }
    // A save stays on the page: the redirect to jxks.aspx is not followed, so a random paper is not drawn again.
    // The charset is named as the site reads it ("; charset="), else the form is read as GB2312.
    // A refused save sets the error cookie (an earlier score's is expired first) and goes to error.aspx.
    if (op == "sv") {
      document.cookie = "error=; path=/; expires=Thu, 01 Jan 1970 00:00:00 GMT";
      fetch(sent.action, { method: "post", headers: { "Content-Type": "application/x-www-form-urlencoded; charset=UTF-8" }, body: new URLSearchParams(new FormData(sent)), redirect: "manual" }).then(function () {
        if (/(^|;\s*)error=/.test(document.cookie)) location.href = "../error.aspx";
      });
      return;
    }
    document.body.appendChild(sent);
    sent.submit();
  }
};
