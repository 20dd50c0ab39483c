<%@ Control Language="vb" AutoEventWireup="false" Inherits="Cybetec.Site.PortalFilenameWizardPage" %>
<%@ Register TagPrefix="site" TagName="ServerFileList" Src="~/ServerFileList.ascx" %>
<site:ServerFileList ID="ServerFileListCtrl" runat="server" />
