<%@ Page Language="vb" AutoEventWireup="false" Inherits="Cybetec.PortalCSSPage" %>
/* Border style "panel" (Styles/Styles.xml), made for the colours bg and line of the StyleID's pane. */
table.panel_<%= StyleID %> { border: 2px solid <%= Me("line") %>; border-collapse: collapse; margin: 4px 0; background: <%= Me("bg") %>; }
td.panel_<%= StyleID %>_head { background: <%= ColorBlend(Me("line"), Me("bg"), 0.5) %>; font-weight: bold; padding: 3px 6px; }
td.panel_<%= StyleID %> { padding: 6px; }
