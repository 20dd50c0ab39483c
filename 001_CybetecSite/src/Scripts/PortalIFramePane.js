// Sizes the IFRAMEs of PortalIFramePane. Each pane's startup script adds one entry to every array:
// the frame's id, its height (blank: as high as the page it shows), its width and the height used
// when that page comes from another site, whose height the browser does not let us read.
var pifp_iframeids = [];
var pifp_iframeheight = [];
var pifp_iframewidth = [];
var pifp_iframeheightexternal = [];

function pifp_SizeFrame(i) {
  var frame = document.getElementById(pifp_iframeids[i]);
  if (!frame) return;
  frame.style.width = pifp_iframewidth[i];
  if (pifp_iframeheight[i] != '') {
    frame.style.height = pifp_iframeheight[i];
    return;
  }
  try {
    var doc = frame.contentWindow.document;
    frame.style.height = Math.max(doc.body.scrollHeight, doc.documentElement.scrollHeight) + 'px';
  } catch (e) {
    frame.style.height = pifp_iframeheightexternal[i];
  }
}

function pifp_SizeFrames() {
  for (var i = 0; i < pifp_iframeids.length; i++) {
    pifp_SizeFrame(i);
    var frame = document.getElementById(pifp_iframeids[i]);
    if (frame) frame.onload = (function (n) { return function () { pifp_SizeFrame(n); }; })(i);
  }
}

if (window.addEventListener) window.addEventListener('load', pifp_SizeFrames, false);
