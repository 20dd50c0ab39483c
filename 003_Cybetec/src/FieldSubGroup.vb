''' <summary>
''' A heading inside a FieldGroup; the settings table lists the fields of one subgroup together.
''' </summary>
Public Class FieldSubGroup
    Public ParentGroup As FieldGroup
    Public GroupName As String
    Public Order As Integer

    Public Sub New(ByVal group As FieldGroup, ByVal name As String, ByVal order As Integer)
        Me.ParentGroup = group
        Me.GroupName = name
        Me.Order = order
    End Sub
End Class
