''' <summary>
''' Names the item an event concerns; PortalItemActionEventArgs adds the action name.
''' </summary>
Public Class PortalItemEventArgs
    Inherits EventArgs

    Public Item As IPortalItem

    Public Sub New(ByVal item As IPortalItem)
        Me.Item = item
    End Sub
End Class
