''' <summary>
''' Descriptors of the settings of a pane that shows one data field, which the data panes
''' (action, frame) share, and the data type a new field gets.
''' </summary>
Public Class PortalFieldPane
    Public Shared DataAppearance As New FieldSubGroup(FieldGroups.Data, "Appearance", 5)

    Public Shared DataGeneralDisplayType As New FieldDescriptor(FieldGroups.DataGeneral, "Display Type", 0)
    Public Shared DataGeneralDataField As New FieldDescriptor(FieldGroups.DataGeneral, "Data Field", 10)
    Public Shared DataAppearanceText As New FieldDescriptor(DataAppearance, "Text", 0)
    Public Shared DataAppearanceImageURL As New FieldDescriptor(DataAppearance, "Image URL", 10)
    Public Shared DataOptionsHintText As New FieldDescriptor(FieldGroups.DataOptions, "Hint Text", 10)

    ''' <summary>
    ''' The display type for a column of the given .NET type name (as in "Price:Decimal"): "date",
    ''' "number", "boolean" or "text". The field's DataFormat comes from the class setting
    ''' "SuggestedFormat-" plus this type.
    ''' </summary>
    Public Shared Function SuggestDataType(ByVal dataField As String) As String
        Select Case LCase(dataField)
            Case "datetime", "date", "datetimeoffset", "timespan"
                Return "date"
            Case "byte", "sbyte", "int16", "int32", "int64", "uint16", "uint32", "uint64", "single", "double", "decimal"
                Return "number"
            Case "boolean"
                Return "boolean"
            Case Else
                Return "text"
        End Select
    End Function
End Class
