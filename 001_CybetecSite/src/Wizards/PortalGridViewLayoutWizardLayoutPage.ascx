<%@ Control Language="vb" AutoEventWireup="false" Inherits="Cybetec.Site.PortalGridViewLayoutWizardLayoutPage" %>
<p>How should the list show its items?</p>
<asp:RadioButton ID="cbxFormat1" runat="server" GroupName="Format" Text="Horizontal: one item per row, the fields side by side" /><br />
<asp:RadioButton ID="cbxFormat2" runat="server" GroupName="Format" Text="Vertical: the fields of an item one below the other" />
