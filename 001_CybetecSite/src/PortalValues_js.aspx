<%@ Page Language="vb" AutoEventWireup="false" Inherits="Cybetec.Site.PortalValues_js" %>
