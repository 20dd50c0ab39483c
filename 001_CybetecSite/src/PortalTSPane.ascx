<%@ Control Language="vb" AutoEventWireup="false" Inherits="Cybetec.Site.PortalTSPane" %>
<%-- The Remote Desktop ActiveX client (MsRdpClient) of the visitor's browser connects to the Terminal
     Server. When it disconnects, the script posts "Disconnect" (with the reason in _ErrorMsg when the
     connection failed) under the pane's UniqueID; when the client cannot be loaded, "ErrorLoading". --%>
<div id="TextMsg" runat="server">Connecting to <%= HttpUtility.HtmlEncode(PaneServer) %>...</div>
<input type="hidden" id="<%= ClientID %>_Event" name="<%= UniqueID %>" value="" />
<input type="hidden" id="<%= ClientID %>_ErrorMsg" name="<%= UniqueID %>_ErrorMsg" value="" />
<object id="<%= ClientID %>_Client" classid="CLSID:9059f30f-4eb1-4bd2-9fdc-36f43a218f4a" width="100%" height="100%"></object>
<script type="text/javascript">
(function () {
  var sizes = [[0, 0], [screen.width, screen.height], [640, 480], [800, 600], [1024, 768], [1280, 1024], [1600, 1200]];
  var resolution = <%= PaneResolution %>;
  var client = document.getElementById('<%= ClientID %>_Client');
  function post(eventName, message) {
    document.getElementById('<%= ClientID %>_Event').value = eventName;
    document.getElementById('<%= ClientID %>_ErrorMsg').value = message || '';
    __doPostBack('', '');
  }
  try {
    client.Server = '<%= HttpUtility.JavaScriptStringEncode(PaneServer) %>';
    client.AdvancedSettings2.RDPPort = <%= PaneServerPort %>;
    client.UserName = '<%= HttpUtility.JavaScriptStringEncode(PaneUserName) %>';
    client.Domain = '<%= HttpUtility.JavaScriptStringEncode(PaneDomain) %>';
    client.AdvancedSettings2.ClearTextPassword = '<%= HttpUtility.JavaScriptStringEncode(PanePassword) %>';
    client.SecuredSettings.StartProgram = '<%= HttpUtility.JavaScriptStringEncode(PaneStartProgram) %>';
    client.SecuredSettings.WorkDir = '<%= HttpUtility.JavaScriptStringEncode(PaneWorkDir) %>';
    client.FullScreen = ('<%= HttpUtility.JavaScriptStringEncode(PaneFullscreen) %>'.toLowerCase() == 'true') || resolution == 1;
    client.DesktopWidth = sizes[resolution][0];
    client.DesktopHeight = sizes[resolution][1];
    client.attachEvent('OnDisconnected', function (reason) {
      post('Disconnect', reason > 3 ? client.GetErrorDescription(reason, client.ExtendedDisconnectReason) : '');
    });
<% If PaneFirstTime Then %>    client.Connect();
<% End If %>  } catch (e) {
    post('ErrorLoading', e.message);
  }
})();
</script>
