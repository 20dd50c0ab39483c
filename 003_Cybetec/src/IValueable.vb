''' <summary>
''' A contract for an object whose one value, of any type, can be read and written.
''' </summary>
Public Interface IValueable
    Property Value() As Object
End Interface
