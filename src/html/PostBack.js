// Shared by every view. Controls call PostBackFunction(this,'<plugin>/<page>.html'): the body is
// "<control name>=<value>" as plain text, the name already starting with the page id that the
// hidden input of form#pageId holds (prefixed when it does not). Values go unencoded: Cloud reads
// the raw text after "=", Local URL-decodes it with "+" kept. Checkboxes send true/false, radios
// and selects their index. Changes are applied by the plugin later and queued, so the view also
// polls with "<pageid>updatecounts=1". A reply is "" or ["id","html",...] with only quotes
// backslash-escaped.
var PollTimer = null;
function PageId() { var e = document.querySelector('#pageId input'); return e ? e.value : ''; }
function PostBackFunction(c, page) {
  var id = PageId(), n = c.name || c.id || '';
  if (n.indexOf(id) != 0) n = id + n;
  Send('/' + page.replace(/^\//, ''), n + '=' + (c.type == 'checkbox' ? String(c.checked) : c.value || ''));
  setTimeout(Poll, 700);
}
function Poll() {
  clearTimeout(PollTimer);
  var id = PageId();
  if (id == '') return;
  Send(location.pathname, id + 'updatecounts=1');
  PollTimer = setTimeout(Poll, 2000);
}
function Send(url, body) {
  fetch(url, { method: 'POST', headers: { 'Content-Type': 'text/plain;charset=UTF-8' }, body: body })
    .then(function (r) { return r.text(); }).then(Apply).catch(function () { });
}
function Apply(t) {
  var m, a = [], re = /"((?:\\["']|\\|[^"\\])*)"/g;
  while ((m = re.exec(t)) != null) a.push(m[1].replace(/\\(["'])/g, '$1'));
  for (var i = 0; i + 1 < a.length; i += 2) {
    var k = a[i], v = a[i + 1], e;
    if (k == 'PAGE_popmessage') alert(v);
    else if (k == 'PAGE_refresh') location.reload();
    else if (k == 'PAGE_newpage') window.open(v);
    else if (k == 'PAGE_back') history.go(parseInt(v, 10));
    else if (k == 'PAGE_select') { } // the selects were redrawn inside the divs; plain selects need nothing more
    else if ((e = document.getElementById(k) || document.getElementsByName(k)[0]) != null) {
      if (/^(INPUT|SELECT|TEXTAREA)$/.test(e.tagName)) e.value = v; else e.innerHTML = v;
    }
  }
}
function ShowTab(h) {
  var p = document.getElementById(h.getAttribute('href').substring(1));
  document.querySelectorAll('.tab-pane').forEach(function (x) { x.classList.remove('active', 'show'); });
  document.querySelectorAll('.tabs a').forEach(function (x) { x.classList.remove('active'); });
  if (p) p.classList.add('active', 'show');
  h.classList.add('active');
  return false;
}
window.addEventListener('load', Poll);
