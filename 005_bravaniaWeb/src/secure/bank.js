// Bank editors: the question shown above the form (spans of examrule.storetypetest*) is copied into
// the form, which then edits it.
(function () {
  function text(id) { var e = document.getElementById(id); return e ? e.textContent : null; }
  function set(id, value) { var e = document.getElementById(id); if (e && value !== null) e.value = value; }
  if (!document.querySelector("input[name=serial]")) return;
  set("tbnr", text("nrxx") !== null ? text("nrxx") : text("lblep2"));
  ["a", "b", "c", "d", "e", "f"].forEach(function (o) { set("tbnr" + o, text(o + "xx")); });
  for (var n = 1; n <= 3; n++) {
    set("RuleTypeList" + n, text("gzid" + n));
    set("NumberBox" + n, text("sydx" + n));
    set("KeywordBox" + n, text("dda" + n));
  }
  var keys = text("keys") || "";
  var boxes = document.getElementsByName("key");
  for (var i = 0; i < boxes.length; i++) boxes[i].checked = keys.indexOf(boxes[i].value) >= 0;
  set("tbmink", text("min"));
  set("MaxKeyBox", text("max"));
  set("MaxScoreBox", text("max"));
  set("Tbmode", "edit");
})();
