<%@ Page Language="vb" AutoEventWireup="false" Inherits="Cybetec.PortalStyleChoicesPage" %>
