''' <summary>
''' A top-level group of admin settings; the settings editor shows one tab per group, in Order.
''' </summary>
<Serializable()> Public Class FieldGroup
    Public GroupName As String
    Public Order As Integer

    Public Sub New(ByVal name As String, ByVal order As Integer)
        Me.GroupName = name
        Me.Order = order
    End Sub
End Class
