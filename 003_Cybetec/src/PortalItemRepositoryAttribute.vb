''' <summary>
''' A named tag a repository carries in its Attributes list, e.g. that its item IDs are not unique.
''' </summary>
Public Class PortalItemRepositoryAttribute
    Public ReadOnly Name As String

    Public Sub New(ByVal name As String)
        Me.Name = name
    End Sub
End Class
