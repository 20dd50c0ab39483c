''' <summary>
''' Marks a pane that holds a list view, so DataContext.CurrentList can find it among the parents.
''' </summary>
Public Interface IPortalViewContainerPane

End Interface
