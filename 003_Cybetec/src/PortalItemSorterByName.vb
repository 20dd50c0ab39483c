''' <summary>
''' Orders items by ItemName, without regard to case.
''' </summary>
Public Class PortalItemSorterByName
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Return String.Compare(CType(x, IPortalItem).ItemName, CType(y, IPortalItem).ItemName, StringComparison.CurrentCultureIgnoreCase)
    End Function
End Class
