<%@ Application Language="vb" Inherits="Cybetec.Global" %>
