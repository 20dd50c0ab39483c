<%@ WebService Language="vb" Class="Cybetec.Portal" %>
