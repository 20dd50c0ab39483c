Namespace ExpressionEvaluator

    ''' <summary>
    ''' An object that stands for a value. Expressions compute with the value itself, and
    ''' "obj.name" reads the member through the memberName argument.
    ''' </summary>
    Public Interface IValue
        Property Value(Optional ByVal memberName As String = Nothing) As Object
    End Interface

End Namespace
