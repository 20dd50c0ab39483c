// Client functions that the portal's rendered markup calls (PortalSite, PortalPane, PortalAdminPopup,
// PortalToolbarPostfix, PortalUpdatePanel, PortalScrollableCtrl, PortalRealtimeDataPane).

var PLP_HIDE = 0;
var PLP_SHOW = 1;

function paj_getElementByID(id) {
  return document.getElementById(id);
}

// Adds a stylesheet once (style sheets reported by panes during a partial postback).
function paj_loadCSSFile(url) {
  var links = document.getElementsByTagName('link');
  for (var i = 0; i < links.length; i++) {
    if (links[i].getAttribute('href') == url) return;
  }
  var link = document.createElement('link');
  link.rel = 'stylesheet';
  link.type = 'text/css';
  link.href = url;
  document.getElementsByTagName('head')[0].appendChild(link);
}

// The selected pane: its handle table, its UniqueID (postback target) and its toolbar commands,
// given as "cmd,group,text,enabled[,itemid];..." by PortalToolbarControlCollection.SerializeToJScript.
var plp_selection = null;

function plp_Select(handleId, uniqueId, childLayoutId, styleFlavour, toolbarScript) {
  if (plp_selection) {
    var old = paj_getElementByID(plp_selection.handleId);
    if (old) old.className = old.className.replace(/ ?plp_selected/g, '');
  }
  var commands = [];
  var entries = toolbarScript ? toolbarScript.split(';') : [];
  for (var i = 0; i < entries.length; i++) {
    var f = entries[i].split(',');
    commands.push({ cmd: f[0], group: f[1], text: f[2] || f[0], enabled: f[3] == '1', itemId: f.length > 4 ? f[4] : '' });
  }
  plp_selection = { handleId: handleId, uniqueId: uniqueId, childLayoutId: childLayoutId, flavour: styleFlavour, commands: commands };
  var handle = paj_getElementByID(handleId);
  if (handle) handle.className += ' plp_selected';
  var last = paj_getElementByID('plp_lastHighlight');
  if (last) last.value = handleId;
  plp_UpdateToolbar();
}

// Posts one toolbar command to the selected pane: PortalPane.RaisePostBackEvent reads "group,cmd,itemid".
function plp_PostCommand(group, cmd, itemId) {
  if (!plp_selection) return;
  __doPostBack(plp_selection.uniqueId, (group || '') + ',' + cmd + ',' + (itemId || ''));
}

function plp_RulerCommand(cmd, handler) {
  handler(cmd);
}

// Opens the selected pane's properties (toolbar command "pane_admin").
function plp_editItem(cmd) {
  plp_PostCommand('', cmd, '');
}

var toolbar = null;

function plp_BuildToolbar(container) {
  return {
    container: container,
    states: {},
    setGroupCommandState: function (group, cmd, state) { this.states[group] = state ? cmd : ''; }
  };
}

// Shows the site buttons (the Pages and Selectors popups), the selected pane's ungrouped commands and
// its theme choosers.
function plp_UpdateToolbar() {
  if (!toolbar || !toolbar.container) return;
  var html = '<a href="javascript:plp_ShowPopup(paj_getElementByID(\'PagesList\'), toolbar_site, PLP_SHOW);">Pages</a>' +
    '<a href="javascript:plp_ShowPopup(paj_getElementByID(\'SelectorsDump\'), toolbar_site, PLP_SHOW);">Selectors</a>';
  if (plp_selection) {
    for (var i = 0; i < plp_selection.commands.length; i++) {
      var c = plp_selection.commands[i];
      if (c.group != '') continue;
      if (c.enabled) {
        html += '<a href="javascript:plp_PostCommand(\'\', \'' + c.cmd + '\', \'' + c.itemId + '\');">' + c.text + '</a>';
      } else {
        html += '<a class="plp_disabled">' + c.text + '</a>';
      }
    }
  }
  toolbar.container.innerHTML = html;
  if (plp_selection) {
    for (var j = 0; j < plp_selection.commands.length; j++) {
      var g = plp_selection.commands[j];
      if (g.group == 'theme_panetype' || g.group == 'theme_flavour') plp_ThemeChooser(g);
    }
  }
}

// A chooser for a theme command: PortalStyleChoices.aspx (PortalStyleChoicesPage) answers the choices
// for the selected pane's "theme.panetype.flavour" as "value:name|..."; choosing one posts
// "group,value" to the pane (PortalPane.ThemeStyle_Change, ThemeFlavour_Change).
function plp_ThemeChooser(c) {
  var current = plp_selection.flavour.replace(/^theme_def\./, '');
  var select = document.createElement('select');
  select.title = c.group;
  toolbar.container.appendChild(select);
  var request = new XMLHttpRequest();
  request.open('GET', 'PortalStyleChoices.aspx?level=' + c.group + '&current=' + encodeURIComponent(current), true);
  request.onload = function () {
    var entries = request.responseText.split('|');
    for (var i = 0; i < entries.length; i++) {
      var pos = entries[i].indexOf(':');
      var value = pos < 0 ? entries[i] : entries[i].substring(0, pos);
      var option = new Option(entries[i].substring(pos + 1), value);
      option.selected = (value == c.cmd);
      select.options.add(option);
    }
  };
  request.send();
  select.onchange = function () { plp_PostCommand(c.group, select.value, ''); };
}

function plp_ShowPopup(popup, anchor, mode) {
  if (!popup) return;
  if (mode == PLP_HIDE) {
    popup.style.visibility = 'hidden';
    return;
  }
  if (anchor) {
    var r = anchor.getBoundingClientRect();
    popup.style.position = 'absolute';
    popup.style.left = (r.left + window.pageXOffset) + 'px';
    popup.style.top = (r.bottom + window.pageYOffset) + 'px';
  }
  popup.style.visibility = 'visible';
}

// Drags the positioned element that holds the handle. For a moveable pane, paneId names the hidden
// input that posts "left,top,width,height" back to the pane; notify is called after the drop.
function plp_DragPane(handleId, paneId, notify) {
  var el = paj_getElementByID(handleId);
  while (el && el != document.body) {
    var pos = window.getComputedStyle(el).position;
    if (pos == 'absolute') break;
    if (!paneId && el.tagName == 'TABLE' && /admin_popup/.test(el.className)) break;
    el = el.parentNode;
  }
  if (!el || el == document.body) return;
  var ev = window.event;
  var startX = ev.clientX, startY = ev.clientY;
  var left = el.offsetLeft, top = el.offsetTop;
  el.style.position = 'absolute';
  document.onmousemove = function (e) {
    el.style.left = (left + e.clientX - startX) + 'px';
    el.style.top = (top + e.clientY - startY) + 'px';
    return false;
  };
  document.onmouseup = function () {
    document.onmousemove = null;
    document.onmouseup = null;
    if (paneId) {
      var input = paj_getElementByID(paneId);
      if (input) input.value = [el.offsetLeft, el.offsetTop, el.offsetWidth, el.offsetHeight].join(',');
      if (notify) notify(paneId);
    }
  };
  return false;
}

// Posts the page so that the pane reads its new position from its hidden input.
function plp_notifyChange(paneId) {
  __doPostBack('', '');
}
