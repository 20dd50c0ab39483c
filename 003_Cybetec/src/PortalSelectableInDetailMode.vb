''' <summary>
''' Marks a pane class whose panes get admin decorations in layout mode as well as in detail mode.
''' </summary>
Public Class PortalSelectableInDetailMode
    Inherits Attribute
End Class
