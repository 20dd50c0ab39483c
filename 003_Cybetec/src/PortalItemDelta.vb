' Overlays an existing item: it copies that item's identity and inherits from it. Save merges the
' overlay's settings into that item and saves it, and Delete deletes that item.
Option Strict Off
Option Explicit On

'- used only to hold settings delta
Public Class PortalItemDelta
    Inherits PortalItemSimple

    Public Sub New(ByVal item As IPortalItem)
        Me.Repository = item.Repository
        Me.ItemParent = item.ItemParent
        Me.ItemName = item.ItemName
        Me.ItemOrder = item.ItemOrder
        Me.ItemID = item.ItemID
        Me.InheritsFrom = item
    End Sub

    Public Overrides Sub Save()
        PortalItemHelper.MergeInheritedSettings(Me)
        Me.InheritsFrom.Save()
    End Sub

    Public Overrides Sub Delete()
        Me.InheritsFrom.Delete()
    End Sub

End Class
