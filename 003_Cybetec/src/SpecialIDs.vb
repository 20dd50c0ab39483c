''' <summary>
''' Item IDs with a meaning of their own; real items have positive IDs and temporary ones count
''' down from -6.
''' </summary>
Public Enum SpecialIDs As Integer
    ''' <summary>
    ''' No item, as in a list where nothing is being edited.
    ''' </summary>
    ID_NOTDEFINED = -1
    ''' <summary>
    ''' The item a list is about to add ({wf_additem_} in scripts).
    ''' </summary>
    ID_ADDNEWITEM = -2
    ''' <summary>
    ''' An item that was never saved; saving it replaces the ID.
    ''' </summary>
    ID_UNSAVEDITEM = -4
End Enum
