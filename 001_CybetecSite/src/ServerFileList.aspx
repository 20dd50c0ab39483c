<%@ Page Language="vb" AutoEventWireup="false" Inherits="Cybetec.Site.ServerFileListPage" %>
<%@ Register TagPrefix="site" TagName="ServerFileList" Src="~/ServerFileList.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Server Files</title>
  <link href="Styles/Standard/Standard.css" type="text/css" rel="stylesheet" />
  <script type="text/javascript" src="Scripts/PortalAjax.js"></script>
</head>
<body>
  <form id="form1" runat="server">
    <site:ServerFileList ID="ServerFileListCtrl" runat="server" />
  </form>
</body>
</html>
