' Stand-in for Telerik.Web.UI: the little browser script of the stand-in controls (row click and
' selection, context menus, tree expand and check, the ajax request, windows and alerts, progress
' polling). $find(clientId) returns the client object of a control, as in the library.
Imports System.Web
Imports System.Web.UI

Namespace Telerik.Web.UI

    Friend Module StubScript

        ''' <summary>A string as a JavaScript literal.</summary>
        Friend Function Js(s As String) As String
            Return HttpUtility.JavaScriptStringEncode(If(s, ""), True)
        End Function

        ''' <summary>Puts the shared script and __doPostBack on the page.</summary>
        Friend Sub Register(page As Page)
            If page Is Nothing Then Return
            page.ClientScript.RegisterClientScriptBlock(GetType(StubScript), "RadStub", Script, True)
            page.ClientScript.GetPostBackEventReference(page, "")
        End Sub

        ''' <summary>Runs script once the page is loaded (after the shared script).</summary>
        Friend Sub Startup(page As Page, control As Control, key As String, script As String)
            If page Is Nothing Then Return
            Register(page)
            page.ClientScript.RegisterStartupScript(GetType(StubScript), control.UniqueID & "|" & key, script, True)
        End Sub

        ''' <summary>
        ''' The client objects built here hold only a few getters and methods, and ajaxRequest posts
        ''' the whole page back through __doPostBack, unlike the library, which sends a partial ajax
        ''' request and updates only the ajaxified parts of the page.
        ''' </summary>
        Private Const Script As String = "
(function () {
if (window.RadStub) return;
var S = window.RadStub = { objs: {} };
window.$find = function (id) { return S.objs[id] || null; };
function el(id) { return document.getElementById(id); }
function post(uid, arg) { __doPostBack(uid, arg); }
function up(n, cls) { while (n && !(n.className && (' ' + n.className + ' ').indexOf(' ' + cls + ' ') >= 0)) n = n.parentNode; return n; }
S.ajax = function (id, uid) { S.objs[id] = { ajaxRequest: function (arg) { post(uid, arg == null ? '' : String(arg)); } }; };
var openMenu = null;
function hideMenu() { if (openMenu) { openMenu.style.display = 'none'; openMenu = null; } }
document.addEventListener('click', hideMenu);
S.menu = function (id) {
  var m = el(id);
  S.objs[id] = { get_element: function () { return m; }, hide: hideMenu,
    show: function (e) { e = e || window.event; hideMenu(); m.style.display = 'block';
      m.style.left = e.clientX + 'px'; m.style.top = e.clientY + 'px'; openMenu = m;
      if (e.stopPropagation) e.stopPropagation(); if (e.preventDefault) e.preventDefault(); } };
};
S.win = function (id) {
  var w = el(id);
  S.objs[id] = { get_element: function () { return w; },
    show: function () { w.style.display = 'block'; }, close: function () { w.style.display = 'none'; } };
};
S.alert = window.radalert = function (text, width, height, title, cb, img) {
  var d = document.createElement('div'); d.className = 'RadWindow rwAlert';
  d.style.cssText = 'display:block;position:fixed;left:50%;top:30%;transform:translate(-50%,0);background:#fff;border:1px solid #888;padding:8px;z-index:3000;' +
    (width ? 'width:' + width + 'px;' : '') + (height ? 'min-height:' + height + 'px;' : '');
  var t = document.createElement('div'); t.className = 'rwTitleBar'; t.appendChild(document.createTextNode(title || '')); d.appendChild(t);
  if (img) { var i = document.createElement('img'); i.src = img; i.style.cssFloat = 'left'; d.appendChild(i); }
  var c = document.createElement('div'); c.className = 'rwContent'; c.innerHTML = text; d.appendChild(c);
  var b = document.createElement('button'); b.type = 'button'; b.appendChild(document.createTextNode('OK'));
  b.onclick = function () { d.parentNode.removeChild(d); if (cb && window[cb]) window[cb](true); };
  d.appendChild(b); document.body.appendChild(d);
};
S.treeToggle = function (sp) {
  var li = up(sp, 'rtLI'), t = up(li, 'RadTreeView');
  if (li.getAttribute('data-load')) { post(t.getAttribute('data-uid'), 'Expand:' + li.getAttribute('data-path')); return false; }
  var ul = li.getElementsByTagName('ul')[0]; if (!ul) return false;
  var open = ul.style.display == 'none'; ul.style.display = open ? '' : 'none'; sp.className = open ? 'rtMinus' : 'rtPlus';
  var st = el(t.id + '_state'), list = st.value ? st.value.split(',') : [], p = li.getAttribute('data-path'), i = list.indexOf(p);
  if (open && i < 0) list.push(p); if (!open && i >= 0) list.splice(i, 1); st.value = list.join(',');
  return false;
};
S.treeClick = function (a) {
  var li = up(a, 'rtLI'), t = up(li, 'RadTreeView');
  if (li.getAttribute('data-pb')) post(t.getAttribute('data-uid'), 'Click:' + li.getAttribute('data-path'));
  else S.treeToggle(li.getElementsByTagName('span')[0]);
  return false;
};
S.treeContext = function (a, e) {
  var li = up(a, 'rtLI'), t = up(li, 'RadTreeView'), m = t.getAttribute('data-menu');
  if (!m || !li.getAttribute('data-ctx') || !S.objs[m]) return true;
  S.objs[m].get_element().setAttribute('data-node', li.getAttribute('data-path')); S.objs[m].show(e); return false;
};
S.treeMenuClick = function (a, uid, item) { var m = up(a, 'RadMenu'); hideMenu(); post(uid, 'Ctx:' + m.getAttribute('data-node') + ':' + item); return false; };
function gridItem(tr) {
  return { get_element: function () { return tr; }, get_itemIndex: function () { return +tr.getAttribute('data-index'); },
    get_selected: function () { return (' ' + tr.className + ' ').indexOf(' rgSelectedRow ') >= 0; },
    set_selected: function (b) { gridSelect(tr, b); },
    getDataKeyValue: function (n) { return tr.getAttribute('data-key-' + n); } };
}
function gridState(g, i, v) { var st = el(g.id + '_state'), a = st.value.split('|'); if (v != null) { a[i] = v; st.value = a.join('|'); } return a[i]; }
function gridSelect(tr, b) {
  var g = up(tr, 'RadGrid'), rows = g.getElementsByTagName('tr');
  for (var i = 0; i < rows.length; i++) if (rows[i] != tr || !b) rows[i].className = rows[i].className.replace(/ ?rgSelectedRow/g, '');
  if (b) { tr.className += ' rgSelectedRow'; gridState(g, 0, tr.getAttribute('data-index')); } else gridState(g, 0, '');
}
S.grid = function (id) {
  var g = el(id);
  function filterRow() { return g.getElementsByClassName('rgFilterRow')[0]; }
  function showFilter(b) { var r = filterRow(); if (r) { r.style.display = b ? '' : 'none'; gridState(g, 1, b ? '1' : ''); } }
  var view = {
    get_selectedItems: function () { var r = [], rows = g.getElementsByClassName('rgSelectedRow'); for (var i = 0; i < rows.length; i++) r.push(gridItem(rows[i])); return r; },
    get_dataItems: function () { var r = [], rows = g.getElementsByTagName('tr'); for (var i = 0; i < rows.length; i++) if (rows[i].getAttribute('data-index') != null) r.push(gridItem(rows[i])); return r; },
    showFilterItem: function () { showFilter(true); }, hideFilterItem: function () { showFilter(false); },
    get_isFilterItemVisible: function () { var r = filterRow(); return !!r && r.style.display != 'none'; } };
  S.objs[id] = { get_element: function () { return g; }, get_masterTableView: function () { return view; } };
};
S.gridRowClick = function (tr) {
  var g = up(tr, 'RadGrid');
  if (g.getAttribute('data-rowpb')) { gridSelect(tr, true); post(g.getAttribute('data-uid'), 'RowClick$' + tr.getAttribute('data-index')); }
  else if (g.getAttribute('data-rowsel')) gridSelect(tr, true);
};
S.gridRowContext = function (tr, e) {
  var g = up(tr, 'RadGrid'), fn = g.getAttribute('data-rowmenu');
  if (!fn || !window[fn]) return true;
  var idx = tr.getAttribute('data-index'), item = gridItem(tr);
  window[fn](S.objs[g.id], { get_domEvent: function () { return e; }, get_itemIndexHierarchical: function () { return idx; },
    get_gridDataItem: function () { return item; } });
  return false;
};
S.gridFilterKey = function (input, e) { if (e.keyCode == 13) { post(up(input, 'RadGrid').getAttribute('data-uid'), 'Filter'); return false; } return true; };
S.gridFilter = function (input) { post(up(input, 'RadGrid').getAttribute('data-uid'), 'Filter'); };
S.tbClick = function (a, e) {
  var tb = up(a, 'RadToolBar'), fn = tb.getAttribute('data-onclick');
  var item = { get_commandName: function () { return a.getAttribute('data-cmd') || ''; },
    get_text: function () { return a.textContent; }, get_element: function () { return a; } };
  if (fn && window[fn]) window[fn](S.objs[tb.id] || tb, { get_item: function () { return item; }, get_domEvent: function () { return e; } });
  return false;
};
S.progress = function (id, url, fn, areaId) {
  S.objs[id] = { get_element: function () { return el(id); } };
  var f = document.forms[0]; if (!f) return;
  f.addEventListener('submit', function () {
    var urid = '' + new Date().getTime() + Math.floor(Math.random() * 1000000);
    var a = f.action.replace(/([?&])RadUrid=[^&]*&?/, '$1').replace(/[?&]$/, '');
    f.action = a + (a.indexOf('?') < 0 ? '?' : '&') + 'RadUrid=' + urid;
    var area = areaId ? el(areaId) : null; if (area) area.style.display = 'block';
    function poll() {
      var x = new XMLHttpRequest(); x.open('GET', url + '?RadUrid=' + urid + '&t=' + new Date().getTime());
      x.onload = function () {
        if (x.status == 200 && x.responseText) {
          var d = JSON.parse(x.responseText);
          if (area) area.getElementsByTagName('span')[0].textContent = d.CurrentOperationText || '';
          if (fn && window[fn]) window[fn](S.objs[id], { get_progressData: function () { return d; } });
        }
        setTimeout(poll, 700);
      };
      x.onerror = function () { setTimeout(poll, 2000); };
      x.send();
    }
    setTimeout(poll, 500);
  });
};
})();
"
    End Module

End Namespace
