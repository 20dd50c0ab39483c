<%@ Page Language="vb" AutoEventWireup="false" Inherits="Cybetec.PortalSite" %>
<!DOCTYPE html>
<html>
<head id="Head" runat="server">
  <asp:PlaceHolder runat="server"><base href="<%= ResolveUrl("~/") %>" /></asp:PlaceHolder>
  <title></title>
  <script type="text/javascript" src="Scripts/PortalAjax.js"></script>
</head>
<body id="Body" runat="server">
  <form id="PageForm" runat="server">
    <asp:ScriptManager ID="PageScriptManager" runat="server" />
    <cybetec:PortalNavigateCtrl ID="NavigateCtrl" runat="server" />
    <input type="hidden" id="AdminItemID" runat="server" />
    <cybetec:PortalToolbarPrefix ID="ToolbarPrefix" runat="server" />
    <asp:PlaceHolder ID="PageFramePlaceHolder" runat="server" />
    <cybetec:PortalToolbarPostfix ID="ToolbarPostfix" runat="server" />
    <asp:UpdatePanel ID="PageAdminPlaceHolder" runat="server" UpdateMode="Conditional"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="PagesUpdatePanel" runat="server"><ContentTemplate><cybetec:PortalPagesDumpPopup ID="PagesList" runat="server" OnCommand="PagesListCtrl_ItemCommand" /></ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="SelectorsUpdatePanel" runat="server"><ContentTemplate><cybetec:PortalSelectorDumpPopup ID="SelectorsDump" runat="server" /></ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="PopupUpdatePanel" runat="server"><ContentTemplate><cybetec:PopupContentsSite ID="PopupPlaceholder" runat="server" /></ContentTemplate></asp:UpdatePanel>
  </form>
  <script type="text/javascript">
    document.PageForm = document.forms['PageForm'];
    window.onload = function () { _onload(); };
  </script>
</body>
</html>
