''' <summary>
''' Which items IPortalItem.ItemChildren lists.
''' </summary>
Public Enum eItemFilterScope As Integer
    ''' <summary>
    ''' The active descendants that show a data field (a DataField setting), as the fields of a
    ''' list layout.
    ''' </summary>
    Fields = 1
End Enum
