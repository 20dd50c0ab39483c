''' <summary>
''' The pane-context contract, known under three names. PaneContext is declared once, here in
''' IPortalControl; IPortalPane and IPortalItemControl (the name most panes list) inherit it, so a
''' clause naming any of the three implements the same member.
''' </summary>
Public Interface IPortalControl

    Property PaneContext() As PortalData.DataContext

End Interface

Public Interface IPortalPane
    Inherits IPortalControl

End Interface

Public Interface IPortalItemControl
    Inherits IPortalPane

End Interface
