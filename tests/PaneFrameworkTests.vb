Imports System.IO
Imports System.Security.Principal
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports Cybetec
Imports Xunit

' The pane framework (J1, J22, J39): a PortalPane loads the pane its item names and renders
' it; the layout pane places its item's panes by Row and Column.
Public Class PaneFrameworkTests

    ''' <summary>A request at a copy of the web root, by a user who may see but not design.</summary>
    Private Shared Sub StartRequest()
        AppDomain.CurrentDomain.SetData(".appPath", WebRoot.Copy() & Path.DirectorySeparatorChar)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("PortalSite.aspx", "", New StringWriter()))
        HttpContext.Current.User = New GenericPrincipal(New GenericIdentity("visitor"), New String() {})
    End Sub

    Private Shared Function AddChild(ByVal rep As IPortalItemRepository, ByVal parent As IPortalItem, ByVal name As String) As IPortalItem
        Dim child As IPortalItem = rep.CreateItem(name)
        parent.AttachChild(child)
        Return child
    End Function

    ''' <summary>A site whose item holds a layout item, and the PortalPane the site builds for that item.</summary>
    Private Shared Function LayoutPane(ByVal rep As IPortalItemRepository, ByRef layoutItem As IPortalItem) As PortalPane
        Dim siteItem As IPortalItem = rep.CreateItem("Demo")
        siteItem.ItemRoles(IPortalItem.Roles.ROLE_ACCESS) = "Everyone"
        layoutItem = AddChild(rep, siteItem, "Layout")
        layoutItem.ItemPaneClass = "Cybetec.PortalLayoutPane"
        Dim site As New PortalSite()
        site.SiteItem = siteItem
        Return New PortalPane(Nothing, New PortalData.DataContext(site.PaneContext, layoutItem, Nothing, Nothing), ISubLayoutPane.ShowModeTypes.SHOW_DETAIL)
    End Function

    ' The pane class is a type name, which PortalItemHelper.LoadControl creates; binding builds its table.
    <Fact>
    Public Sub PaneLoadsTheLibraryPaneItsItemNamesAndRendersIt()
        StartRequest()
        Dim rep As New PortalItemRepositoryMemory()
        Dim layoutItem As IPortalItem = Nothing
        Dim pane As PortalPane = LayoutPane(rep, layoutItem)
        AddChild(rep, layoutItem, "Text")

        pane.DataBind()
        Dim html As New StringWriter()
        pane.RenderControl(New HtmlTextWriter(html))

        Dim layout As PortalLayoutPane = Assert.IsType(Of PortalLayoutPane)(pane.SubPane)
        Assert.Same(layoutItem, layout.PaneContext.Item)
        Assert.Contains(PortalHelper.PaneID("t", layoutItem) & """", html.ToString())
        Assert.Contains("<td", html.ToString())
    End Sub

    ' Items at one place share a cell; a column a row span covers gets no cell in the row below, so F
    ' follows C there; a gap before a pane becomes an empty cell.
    <Fact>
    Public Sub LayoutPlacesPanesByRowAndColumnAroundSpans()
        StartRequest()
        Dim rep As New PortalItemRepositoryMemory()
        Dim layoutItem As IPortalItem = Nothing
        Dim pane As PortalPane = LayoutPane(rep, layoutItem)
        For Each spec As String In New String() {"E:2:1:1:2", "F:1:2:1:1", "D:0:0:1:1", "C:1:0:1:1", "B:0:0:1:1", "A:0:1:2:1"}
            Dim part As String() = spec.Split(":"c)
            Dim item As IPortalItem = AddChild(rep, layoutItem, part(0))
            item.ItemSettings.SetSetting("Row", CInt(part(1)))
            item.ItemSettings.SetSetting("Column", CInt(part(2)))
            item.ItemSettings.SetSetting("RowSpan", CInt(part(3)))
            item.ItemSettings.SetSetting("ColSpan", CInt(part(4)))
        Next

        pane.DataBind()
        Dim layout As PortalLayoutPane = CType(pane.SubPane, PortalLayoutPane)
        Dim rows As New List(Of String)
        For Each row As HtmlTableRow In CType(layout.Controls(0), HtmlTable).Rows
            Dim cells As New List(Of String)
            For Each cell As HtmlTableCell In row.Cells
                Dim names As New List(Of String)
                For Each cellPane As PortalPane In cell.Controls
                    names.Add(cellPane.PaneContext.Item.ItemName)
                Next
                cells.Add(String.Join(",", names) & If(cell.RowSpan > 1, "/r" & cell.RowSpan, "") & If(cell.ColSpan > 1, "/c" & cell.ColSpan, ""))
            Next
            rows.Add(String.Join("|", cells))
        Next

        Assert.Equal(New String() {"B,D|A/r2", "C|F", "|E/c2"}, rows.ToArray())
        Assert.Equal(3, layout(True))
        Assert.Equal(3, layout.MaxRowSpan)
    End Sub

    ' As a list view pages its items (J31): the rows go into the owner's table after its section row,
    ' once per data item of the page; each data item's row event comes before its panes' events, and
    ' a click on a row names that row's data item.
    <Fact>
    Public Sub LayoutRepeatsItsRowsForThePageOfDataIntoTheOwnersTable()
        StartRequest()
        Dim rep As New PortalItemRepositoryMemory()
        Dim layoutItem As IPortalItem = Nothing
        Dim layout As PortalLayoutPane = CType(LayoutPane(rep, layoutItem).SubPane, PortalLayoutPane)
        ' Panes of a library class, so that each cell has a pane to report.
        Dim nameField As IPortalItem = AddChild(rep, layoutItem, "Name")
        Dim priceField As IPortalItem = AddChild(rep, layoutItem, "Price")
        nameField.ItemPaneClass = "Cybetec.PortalLayoutPane"
        priceField.ItemPaneClass = "Cybetec.PortalLayoutPane"
        priceField.ItemSettings.SetSetting("Column", 1)
        Dim data As New ArrayList
        For Each name As String In New String() {"D0", "D1", "D2", "D3", "D4"}
            data.Add(rep.CreateItem(name))
        Next
        layout.DataCollection = data
        layout.PageStartIndex = 1
        layout.PageSize = 3
        Dim events As New List(Of String)
        AddHandler layout.LayoutRepeaterItemDataBound,
            Sub(sender As Object, e As ILayoutPane.LayoutRepeaterItemEventArgs)
                events.Add(If(e.Ctrl Is Nothing, "row", e.Item.ItemName) & ":" & e.DataItemIndex)
                If e.Ctrl Is Nothing Then e.RowClickable = True
            End Sub
        Dim clicked As IPortalItem = Nothing
        AddHandler layout.ClickRow, Sub(sender As Object, e As PortalItemEventArgs) clicked = e.Item
        Dim table As New HtmlTable()
        Dim sectionRow As New HtmlTableRow()
        table.Rows.Add(sectionRow)
        table.Rows.Add(New HtmlTableRow())

        Dim repeats As Array() = layout.CreateChildControlsIntoTable(table, sectionRow, True)
        layout.RaisePostBackEvent("row:2")

        Assert.Equal(3, repeats.Length)
        Assert.Equal(5, table.Rows.Count)
        Assert.Equal("D1", CType(table.Rows(1).Cells(0).Controls(0), PortalPane).PaneContext.DataItem.ItemName)
        Assert.Equal(New String() {"row:1", "Name:1", "Price:1", "row:2", "Name:2", "Price:2", "row:3", "Name:3", "Price:3"}, events.ToArray())
        Assert.Same(data(2), clicked)
    End Sub

End Class
