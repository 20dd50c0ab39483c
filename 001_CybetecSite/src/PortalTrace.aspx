<%@ Page Language="vb" AutoEventWireup="false" Inherits="Cybetec.TraceResultsPage" %>
<%-- The session's trace entries (tracing is on with trace="true" in web.config's cybetec section).
     TraceResultsPage writes the trace table after this markup, so body and html stay open. --%>
<!DOCTYPE html>
<html>
<head><title>Session trace</title></head>
<body>
<h3>Session trace</h3>
