' User control that appends the session's trace table after its child controls.
Imports System.Web.UI
Public Class TraceResultsPane
    Inherits System.Web.UI.UserControl

    Protected Overrides Sub RenderChildren(ByVal writer As System.Web.UI.HtmlTextWriter)
        MyBase.RenderChildren(writer)
        PortalTrace.Current.Render(writer)
    End Sub

End Class
