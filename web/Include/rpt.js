// Report pages: the form's run button, moving between inputs, number input and printing.
function rptgo() {
  var f = document.bosfrm, q = [];
  for (var i = 0; i < f.elements.length; i++) {
    var e = f.elements[i];
    if (!e.name || ((e.type == 'checkbox' || e.type == 'radio') && !e.checked)) continue;
    if (e.multiple) { for (var j = 0; j < e.options.length; j++) if (e.options[j].selected) q.push(encodeURIComponent(e.name) + '=' + encodeURIComponent(e.options[j].value)); }
    else q.push(encodeURIComponent(e.name) + '=' + encodeURIComponent(e.value));
  }
  location.href = '?' + q.join('&');
}
function isEnterOnly(e) { return e.keyCode == 13 && !e.ctrlKey; }
function nextfocus(name) { var f = document.bosfrm, i; for (i = 0; i < f.elements.length; i++) if (f.elements[i].name == name) break; if (f.elements[i + 1]) f.elements[i + 1].focus(); }
function cnextfocus(e, name) { if (e.keyCode == 13) { if (e.ctrlKey) rptgo(); else nextfocus(name); } }
function insertSepr(v) { var p = String(v).replace(/,/g, '').split('.'); p[0] = p[0].replace(/\B(?=(\d{3})+(?!\d))/g, ','); return p.join('.'); }
function myPrint() { window.print(); }
