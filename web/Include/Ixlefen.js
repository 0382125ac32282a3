// Help desk screens: the links the grid, the issue panel and the history write.
function navi(t) { location.href = 'Issue.aspx?t=' + encodeURIComponent(t); }
function viewhist(t) { location.href = 'History.aspx?t=' + encodeURIComponent(t); }
function issuecloseW() { if (history.length > 1) history.back(); else window.close(); }
function fsubmit(e) { if (e.keyCode == 13) document.bosfrm.submit(); }
function nfocus(e, id) { if (e.keyCode == 13) cfocus(id); }
function cfocus(id) { var x = document.getElementById(id); if (x) x.focus(); }
