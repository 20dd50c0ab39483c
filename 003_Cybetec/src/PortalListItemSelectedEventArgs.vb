''' <summary>
''' Holds the portal item that a list selection refers to; a plain class, not an EventArgs.
''' </summary>
Public Class PortalListItemSelectedEventArgs
    Public Item As IPortalItem
End Class
