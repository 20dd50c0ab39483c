' Declares the events a layout pane raises: when its repeater creates or binds an item, when the
' layout changes or gains a new item, and when a command occurs. The nested argument classes carry
' the item and its data item, the bound list and the item's index in it, and the context. They
' also carry public flags and class names for hiding or styling rows and cells.
Imports PortalData

Public Interface ILayoutPane
    Event LayoutRepeaterItemCreated(ByVal sender As Object, ByVal args As LayoutRepeaterItemEventArgs)
    Event LayoutRepeaterItemDataBound(ByVal sender As Object, ByVal args As LayoutRepeaterItemEventArgs)
    Event LayoutChanged(ByVal sender As Object, ByVal args As LayoutChangedEventArgs)
    Event NewLayoutItem(ByVal sender As Object, ByVal args As LayoutChangedEventArgs)
    Event Command(ByVal sender As System.Object, ByVal e As ICommandPane.CommandEventArgs)

    Class LayoutRepeaterItemEventArgs
        Public Item As IPortalItem
        Public DataItem As IPortalItem
        Public Ctrl As System.Web.UI.Control
        Public CommandName As String
        Public DataItemList As IList
        Public DataItemIndex As Integer
        Public Context As PortalData.DataContext
        Public HideAllRows As Boolean
        Public HideCell As Boolean
        Public RowClass As String
        Public CellClass As String
        ''' <summary>
        ''' RowClickable is the only field given an explicit default; the others start as Nothing,
        ''' zero or False.
        ''' </summary>
        Public RowClickable As Boolean = False
    End Class

    Class LayoutChangedEventArgs
        Inherits System.EventArgs

        Public Item As IPortalItem
    End Class

End Interface
