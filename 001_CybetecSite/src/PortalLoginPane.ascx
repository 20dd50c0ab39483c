<%@ Control Language="vb" AutoEventWireup="false" Inherits="Cybetec.Site.PortalLoginPane" %>
<table class="LoginPane">
  <tr><td>User name</td><td><asp:TextBox ID="UserNameTextBox" runat="server" /></td></tr>
  <tr><td>Password</td><td><asp:TextBox ID="PasswordTextBox" runat="server" TextMode="Password" /></td></tr>
  <tr><td></td><td><asp:CheckBox ID="RememberCheckBox" runat="server" Text="Remember me" /></td></tr>
  <tr><td></td><td><asp:Button ID="LoginButtonLinkButton" runat="server" Text="Log in" /></td></tr>
</table>
<%= AdditionalText %>
