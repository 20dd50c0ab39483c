<%@ Page Language="vb" AutoEventWireup="false" Inherits="Cybetec.TraceResultsPage" %>
<%-- The session's trace entries (tracing is on with trace="true" in web.config's cybetec section). --%>
<!DOCTYPE html>
<html>
<head><title>Session trace</title></head>
<body>
<h3>Session trace</h3>
</body>
</html>
