' Page that renders its own controls and then appends the session's trace table.
Imports System.Web
Imports System.Web.UI
Imports System.Web.SessionState
Public Class TraceResultsPage
    Inherits System.Web.UI.Page

    Protected Overrides Sub RenderChildren(ByVal writer As System.Web.UI.HtmlTextWriter)
        MyBase.RenderChildren(writer)
        PortalTrace.Current.Render(writer)
    End Sub
End Class
