<%@ Control Language="vb" AutoEventWireup="false" Inherits="Cybetec.Site.PortalGridViewLayoutWizardOptionsPage" %>
<p>Which headings and buttons should the list have?</p>
<table>
  <tr><td colspan="2"><asp:CheckBox ID="cbxHeadings" runat="server" Text="Headings" /></td></tr>
  <tr><td><asp:CheckBox ID="cbxSelectLeft" runat="server" Text="Select on the left" /></td>
      <td><asp:CheckBox ID="cbxSelectRight" runat="server" Text="Select on the right" /></td></tr>
  <tr><td><asp:CheckBox ID="cbxEditLeft" runat="server" Text="Edit on the left" /></td>
      <td><asp:CheckBox ID="cbxEditRight" runat="server" Text="Edit on the right" /></td></tr>
  <tr><td><asp:CheckBox ID="cbxDeleteLeft" runat="server" Text="Delete on the left" /></td>
      <td><asp:CheckBox ID="cbxDeleteRight" runat="server" Text="Delete on the right" /></td></tr>
  <tr><td><asp:CheckBox ID="cbxAddHeader" runat="server" Text="Add row in the header" /></td>
      <td><asp:CheckBox ID="cbxAddFooter" runat="server" Text="Add row in the footer" /></td></tr>
  <tr><td><asp:CheckBox ID="cbxNextPrevHeader" runat="server" Text="Pages in the header" /></td>
      <td><asp:CheckBox ID="cbxNextPrevFooter" runat="server" Text="Pages in the footer" /></td></tr>
  <tr><td><asp:CheckBox ID="cbxFirstLastHeader" runat="server" Text="First/last in the header" /></td>
      <td><asp:CheckBox ID="cbxFirstLastFooter" runat="server" Text="First/last in the footer" /></td></tr>
  <tr><td colspan="2">Page size <asp:TextBox ID="txtPageSize" runat="server" Columns="4" /></td></tr>
</table>
