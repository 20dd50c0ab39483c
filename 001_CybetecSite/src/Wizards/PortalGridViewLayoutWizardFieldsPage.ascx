<%@ Control Language="vb" AutoEventWireup="false" Inherits="Cybetec.Site.PortalGridViewLayoutWizardFieldsPage" %>
<p>Which fields should the list show, and in which order?</p>
<table>
  <tr>
    <td>Available<br /><asp:ListBox ID="lbxAvailable" runat="server" SelectionMode="Multiple" Rows="8" Width="150px" /></td>
    <td>
      <asp:ImageButton ID="btnSelect" runat="server" ImageUrl="~/Styles/Standard/Layout/Icons/navigate_right.gif" AlternateText="Add" /><br />
      <asp:ImageButton ID="btnUnselect" runat="server" ImageUrl="~/Styles/Standard/Layout/Icons/navigate_left.gif" AlternateText="Remove" />
    </td>
    <td>Shown<br /><asp:ListBox ID="lbxSelected" runat="server" SelectionMode="Multiple" Rows="8" Width="150px" /></td>
    <td>
      <asp:ImageButton ID="btnUp" runat="server" ImageUrl="~/Styles/Standard/Layout/Icons/navigate_up.gif" AlternateText="Up" /><br />
      <asp:ImageButton ID="btnDown" runat="server" ImageUrl="~/Styles/Standard/Layout/Icons/navigate_down.gif" AlternateText="Down" />
    </td>
  </tr>
  <tr>
    <td colspan="4">Other field: <asp:TextBox ID="txtAddBox" runat="server" />
      <asp:ImageButton ID="btnAdd" runat="server" ImageUrl="~/Styles/Standard/Layout/Icons/navigate_right.gif" AlternateText="Add field" /></td>
  </tr>
</table>
