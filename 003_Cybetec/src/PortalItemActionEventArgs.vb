''' <summary>
''' Raised by IPortalItem.PerformAction with the name of the action.
''' </summary>
Public Class PortalItemActionEventArgs
    Inherits PortalItemEventArgs

    Public Name As String

    Public Sub New(ByVal item As IPortalItem, ByVal name As String)
        MyBase.New(item)
        Me.Name = name
    End Sub
End Class
