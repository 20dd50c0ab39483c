' Turns off view state for this table cell: it saves nothing, and anything passed to it for
' restoring is ignored.
Option Strict On
Option Explicit On
Imports System.Web.UI.HtmlControls

Public Class HtmlTableCellNoViewstate
    Inherits HtmlTableCell

    Protected Overrides Function SaveViewState() As Object
        Return Nothing
    End Function

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        ' overriden to do nothing 
    End Sub
End Class
