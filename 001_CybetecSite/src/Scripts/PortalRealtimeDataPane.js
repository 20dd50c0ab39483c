// Client part of PortalRealtimeDataPane: fetches the pane's RealTimeData item as content (url)
// after initDelay ms and then every delay ms, and shows the newest maxHistory answers, newest
// first, in msgArea. The page's selectors (form field selectorsField, when the page has one) go
// along as a POST; progressSelector, when set, names the URL parameter (the selector
// "?<name>") that carries the number of the poll.
function RealTimePane(id, url, progressSelector, delay, initDelay, maxHistory, msgArea, selectorsField) {
  this.id = id;
  this.url = url;
  this.progressSelector = progressSelector;
  this.delay = delay;
  this.maxHistory = maxHistory > 0 ? maxHistory : 1;
  this.msgArea = msgArea;
  this.selectorsField = selectorsField;
  this.count = 0;
  var self = this;
  window.setTimeout(function () { self.poll(); }, initDelay);
}

RealTimePane.prototype.poll = function () {
  var self = this;
  var url = this.url;
  this.count++;
  if (this.progressSelector != '') {
    url += (url.indexOf('?') < 0 ? '?' : '&') + encodeURIComponent(this.progressSelector) + '=' + this.count;
  }
  var request = new XMLHttpRequest();
  var form = document.forms[0];
  var selectors = form && form.elements[this.selectorsField] ? form.elements[this.selectorsField].value : null;
  request.open(selectors != null ? 'POST' : 'GET', url, true);
  request.onreadystatechange = function () {
    if (request.readyState != 4) return;
    if (request.status == 200) self.show(request.responseText);
    window.setTimeout(function () { self.poll(); }, self.delay);
  };
  if (selectors != null) {
    request.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    request.send(encodeURIComponent(this.selectorsField) + '=' + encodeURIComponent(selectors));
  } else {
    request.send(null);
  }
};

RealTimePane.prototype.show = function (html) {
  if (!this.msgArea) return;
  var entry = document.createElement('div');
  entry.innerHTML = html;
  this.msgArea.insertBefore(entry, this.msgArea.firstChild);
  while (this.msgArea.childNodes.length > this.maxHistory) {
    this.msgArea.removeChild(this.msgArea.lastChild);
  }
};
