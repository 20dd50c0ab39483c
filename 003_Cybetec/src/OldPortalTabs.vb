''' <summary>
''' Rebuilds TabList from the active children of fromItem, clearing it first so a null item leaves
''' it empty. Each accessible child becomes an OldPortalTab titled by its TabTitle value. Children
''' with TabHide set to 1 are skipped unless they are the current tab.
''' </summary>
Public Class OldPortalTabs
    Public TabList As New ArrayList

    Public Sub LoadTabs(ByVal fromItem As IPortalItem, ByVal currentTab As String)
        TabList.Clear()
        If (fromItem Is Nothing) Then Return
        Dim item As IPortalItem
        For Each item In fromItem.Children(PortalItemState.Active)
            Dim ptitle As String = item.Value("TabTitle", "")
            If (item.IsAccessable) And (item.ItemSettings.GetIntSetting("TabHide", 0) <> 1 Or currentTab = item.ItemName) Then
                Dim tab As New OldPortalTab
                tab.Title = ptitle
                tab.ID = item.ItemName
                TabList.Add(tab)
            End If
        Next
    End Sub
End Class
