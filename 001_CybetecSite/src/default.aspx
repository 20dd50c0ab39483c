<%@ Page Language="vb" AutoEventWireup="false" Inherits="Cybetec.Site._Default" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Cybetec</title></head>
<body>
  <form id="form1" runat="server">
    <div><a href="PortalSite.aspx">Cybetec portal</a></div>
  </form>
</body>
</html>
