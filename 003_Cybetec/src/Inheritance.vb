''' <summary>
''' How an item is connected to the classes it inherits from (PortalItemHelper.ConnectInheritance).
''' </summary>
<Flags()> _
Public Enum Inheritance As Integer
    NoConnect = 0
    ''' <summary>
    ''' The item itself is linked to the class named by its InheritsFromName.
    ''' </summary>
    ConnectParent = 1
    Self = ConnectParent
    ''' <summary>
    ''' The item's children are connected as well.
    ''' </summary>
    ConnectChildren = 2
    ''' <summary>
    ''' Children of the class that the item lacks are created.
    ''' </summary>
    ConnectMissing = 4
    ConnectAll = ConnectParent Or ConnectChildren Or ConnectMissing
End Enum
