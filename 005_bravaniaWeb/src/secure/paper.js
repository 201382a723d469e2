// Paper question editors: the question shown above the form (spans of examrule.typetest*) is copied
// into the form, which then edits it.
(function () {
  function text(id) { var e = document.getElementById(id); return e ? e.textContent : null; }
  function set(id, value) { var e = document.getElementById(id); if (e && value !== null) e.value = value; }
  var stem = text("nrxx") !== null ? text("nrxx") : text("lblep2");
  if (stem === null && text("axx") === null) return;
  set("tbnr", stem);
  ["a", "b", "c", "d", "e", "f"].forEach(function (o) { set("tbnr" + o, text(o + "xx")); });
  if (text("keyin") !== null && !document.getElementById("Ddlselect")) set("tbnra", text("keyin"));
  else if (text("keyin") !== null) set("Ddlselect", text("keyin") == "\u00d7" ? "False" : "True");
  for (var n = 1; n <= 3; n++) {
    set("RuleType" + n + "List", text("gzid" + n));
    set("QuestionNumbers" + n, text("sydx" + n));
    set("Keyword" + n, text("dda" + n));
  }
  var keys = text("keys") || "";
  var boxes = document.getElementsByName("key");
  for (var i = 0; i < boxes.length; i++) boxes[i].checked = keys.indexOf(boxes[i].value) >= 0;
  set("TextBoxfz", text("pointin"));
  set("Tbmode", "edit");
})();
