<%@ Control Language="vb" AutoEventWireup="false" Inherits="Cybetec.Site.AccessDenied" %>
<div class="access_denied">Access denied: you may not see this part of the site.</div>
