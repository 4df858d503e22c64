/* Stand-in for the third-party date picker client script (oboutCalendar.js) that
   DrameTec.Calendar.Calendar writes a "new oboutCalendar(...)" call for. Own code, written from the
   arguments and calls in Calendar.cs Render. Months change at once: speed, and the fixed true after
   the client callback, are not used. The "n" of the hidden field's "Y.M.D.n" is the month panel
   (0 or 1) that the date was picked in. */
function oboutCalendar(id, speed, dbl, monthNames, dayNames, today, showOther, sundayWeek,
    cMonth, cMonthContainer, cDay, cDayName, cDisabled, cMonthTitle, cToday, cSelected, cSpecial,
    dateMin, dateMax, disableWeekend, onChanged, always, specials, dateFormat, postBack,
    selected, panel, datePicker, width, textBox, offsetLeft, offsetTop,
    allowSelectSpecial, specialTips, allowDeselect, enabledExpr) {
  var $ = function (s) { return document.getElementById(s); };
  var box = $(id + "Calendar"), mover = $(id + "mover");
  var isEnabled = enabledExpr ? new Function("date", "return (" + enabledExpr + ");") : null;
  var start = selected || today;
  var shown = new Date(start.getFullYear(), start.getMonth() - (selected ? panel : 0), 1);
  var fallback = { day: "", disabled: "color:#c0c2c1", today: "font-weight:bold", special: "color:crimson", selected: "background:#99ccee" };
  var classes = { day: cDay, disabled: cDisabled, today: cToday, special: cSpecial, selected: cSelected };
  this.version = "1.1.0.0";

  function same(a, b) {
    return !!a && !!b && a.getFullYear() == b.getFullYear() && a.getMonth() == b.getMonth() && a.getDate() == b.getDate();
  }
  function special(d) {
    for (var i = 0; specials && i < specials.length; i++) if (same(d, specials[i])) return i;
    return -1;
  }
  function esc(s) { return String(s).replace(/&/g, "&amp;").replace(/"/g, "&quot;").replace(/</g, "&lt;"); }
  function cls(c) { return c ? ' class="' + c + '"' : ""; }
  function allowed(d) {
    var wd = d.getDay();
    return !(dateMin && d < dateMin) && !(dateMax && d > dateMax) && !(disableWeekend && (wd == 0 || wd == 6)) &&
      (allowSelectSpecial || special(d) < 0) && (!isEnabled || !!isEnabled(d));
  }
  function format(d) {
    var y = d.getFullYear(), m = d.getMonth() + 1, n = d.getDate();
    return (dateFormat || "m/d/yyyy").replace(/yyyy|yy|mm|m|dd|d/gi, function (t) {
      switch (t.toLowerCase()) {
        case "yyyy": return y;
        case "yy": return String(y).slice(2);
        case "mm": return (m < 10 ? "0" : "") + m;
        case "m": return m;
        case "dd": return (n < 10 ? "0" : "") + n;
        default: return n;
      }
    });
  }
  function cell(d, p) {
    var roles = [], tip = "", s = special(d);
    if (!allowed(d)) roles.push("disabled"); else roles.push("day");
    if (same(d, today)) roles.push("today");
    if (s >= 0) { roles.push("special"); tip = specialTips && specialTips[s] ? ' title="' + esc(specialTips[s]) + '"' : ""; }
    if (same(d, selected)) roles.push("selected");
    var names = [], styles = ["text-align:center", roles[0] == "day" ? "cursor:pointer" : ""];
    for (var i = 0; i < roles.length; i++) if (classes[roles[i]]) names.push(classes[roles[i]]); else styles.push(fallback[roles[i]]);
    return "<td" + cls(names.join(" ")) + ' style="' + styles.join(";") + '"' + tip +
      (roles[0] == "day" ? ' data-d="' + [d.getFullYear(), d.getMonth(), d.getDate(), p].join(",") + '"' : "") + ">" + d.getDate() + "</td>";
  }
  function month(first, p) {
    var y = first.getFullYear(), m = first.getMonth(), lead = (first.getDay() - (sundayWeek ? 0 : 1) + 7) % 7;
    var h = "<div" + cls(cMonthContainer) + ' style="width:' + width + 'px"><table' + cls(cMonth) +
      ' width="100%" cellspacing="0" cellpadding="1"><tr><td colspan="7"' + cls(cMonthTitle) +
      ' style="text-align:center;font-weight:bold">' + monthNames[m] + " " + y + "</td></tr><tr>";
    for (var i = 0; i < 7; i++) h += "<td" + cls(cDayName) + ' style="text-align:center">' + dayNames[(i + (sundayWeek ? 0 : 1)) % 7] + "</td>";
    for (var k = 0; k < 42; k++) {
      var d = new Date(y, m, 1 - lead + k);
      if (k % 7 == 0) h += "</tr><tr>";
      h += d.getMonth() == m ? cell(d, p) : "<td" + cls(cDisabled) + ' style="text-align:center;' + (cDisabled ? "" : fallback.disabled) + '">' +
        (showOther ? d.getDate() : "&#160;") + "</td>";
    }
    return h + "</tr></table></div>";
  }
  function draw() {
    var h = "";
    for (var p = 0; p < (dbl ? 2 : 1); p++) h += '<td valign="top">' + month(new Date(shown.getFullYear(), shown.getMonth() + p, 1), p) + "</td>";
    mover.rows[0].innerHTML = h;
    var sel = $(id + "DD");
    if (sel) sel.value = shown.getFullYear();
  }
  function go(first) {
    if ((dateMin && new Date(first.getFullYear(), first.getMonth() + (dbl ? 2 : 1), 0) < dateMin) || (dateMax && first > dateMax)) return;
    shown = first;
    draw();
  }
  function hide() { box.style.display = "none"; }
  function pick(d, p) {
    var hidden = $("h" + id) || document.getElementsByName("h" + id)[0], tb = textBox && $(textBox);
    selected = allowDeselect && same(d, selected) ? null : d;
    if (hidden) hidden.value = selected ? [d.getFullYear(), d.getMonth() + 1, d.getDate(), p].join(".") : "0";
    if (tb) tb.value = selected ? format(d) : "";
    draw();
    if (onChanged) onChanged(selected);
    if (datePicker) hide();
    if (postBack) new Function(postBack)();
  }

  // Moves one month back (direction 1) or forward (direction 0).
  this.aa = function (direction) { go(new Date(shown.getFullYear(), shown.getMonth() + (direction == 1 ? -1 : 1), 1)); };
  // Shows the given year, same month.
  this.fo = function (year) { go(new Date(parseInt(year, 10), shown.getMonth(), 1)); };
  // Date picker button: shows the calendar beside the button, or hides it.
  this.an = function (e) {
    e = e || window.event;
    e.cancelBubble = true;
    if (e.stopPropagation) e.stopPropagation();
    if (box.style.display == "block") return hide();
    box.style.display = "block";
    var parent = box.offsetParent, b = $(id + "B").getBoundingClientRect();
    var r = !parent || parent == document.body ? { left: -window.pageXOffset, top: -window.pageYOffset } : parent.getBoundingClientRect();
    box.style.left = (b.left - r.left + (offsetLeft != null ? offsetLeft : 0)) + "px";
    box.style.top = (b.top - r.top + (offsetTop != null ? offsetTop : b.height)) + "px";
  };

  mover.onclick = function (e) {
    var t = e.target;
    while (t && t != mover && !(t.getAttribute && t.getAttribute("data-d"))) t = t.parentNode;
    if (!t || t == mover) return;
    var a = t.getAttribute("data-d").split(",");
    pick(new Date(+a[0], +a[1], +a[2]), +a[3]);
  };
  box.style.width = (dbl ? 2 : 1) * (width + 8) + "px";
  if (datePicker) document.addEventListener("click", function (e) { if (!box.contains(e.target)) hide(); });
  else box.style.visibility = "visible";
  draw();
}
