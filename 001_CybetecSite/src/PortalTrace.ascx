<%@ Control Language="vb" AutoEventWireup="false" Inherits="Cybetec.TraceResultsPane" %>
<div class="trace_pane">The session's trace entries:</div>
