''' <summary>
''' State of an item; the values are flags so that a filter such as Children(All) can take
''' several states at once.
''' </summary>
<Flags()> _
Public Enum PortalItemState As Integer
    Active = 1
    ''' <summary>
    ''' Marks a child that came from the item's class and was removed from this item; it is kept
    ''' so that connecting the inheritance again does not bring the child back.
    ''' </summary>
    RemovedInherited = 2
    All = Active Or RemovedInherited
End Enum
