''' <summary>
''' Interface implemented by objects that change the state of the execution of the portal.
''' </summary>
Public Interface IPortalSelectable
    Inherits Cybetec.ExpressionEvaluator.IValue

    ''' <summary>
    ''' One member of the value, Nothing for the default one; the same as Value(memberName). A
    ''' default property needs a required parameter, so Value itself cannot be the default.
    ''' </summary>
    Default ReadOnly Property Member(ByVal memberName As String) As Object

    Event SelectorChanged(ByVal sender As Object, ByVal sca As SelectorChangedEventArgs)
    Event SelectorChanging(ByVal sender As Object, ByVal sca As SelectorChangedEventArgs)
    Event SelectorInitialized(ByVal sender As Object, ByVal sca As SelectorChangedEventArgs)
    Class SelectorChangedEventArgs
        Public Name As String
        Public Member As String
        Public Value As Object
        ''' <summary>
        ''' The ID member when Value is an item snapshot hashtable, otherwise Value itself.
        ''' </summary>
        Public IDValue As Object
        Public PrevValue As Object


        Public Sub New()

        End Sub

        ''' <summary>
        ''' Leaves Member and IDValue as Nothing.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal value As Object, ByVal prevvalue As Object)
            Me.Name = name
            Me.Value = value
            Me.PrevValue = prevvalue
        End Sub
    End Class
End Interface
