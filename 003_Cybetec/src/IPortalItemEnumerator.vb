''' <summary>
''' Enumerates the items of a PortalItemCollection.
''' </summary>
Public Interface IPortalItemEnumerator
    Inherits IEnumerator
End Interface
