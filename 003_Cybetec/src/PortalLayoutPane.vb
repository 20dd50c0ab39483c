Imports System.Web.UI
Imports System.Web.UI.HtmlControls

''' <summary>
''' Lays the children of its item out in a table, one PortalPane per child, placed by the child's
''' Row and Column settings and spread over ColSpan columns and RowSpan rows. With a DataCollection
''' the rows are repeated once for every data item, which the sub panes show. The list views use
''' it that way: they have the rows written into their own table (TableModeInTable) and follow the
''' row, cell and command events.
''' </summary>
<PortalPane.PortalPaneBlockType()> _
Public Class PortalLayoutPane
    Inherits Control
    Implements IPortalItemControl, IPortalAdminableControl, IPortalAdminableContainer, IPortalAdminableToolbarControl, _
        ISubLayoutPane, ILayoutPane, IPostBackEventHandler

    Public Enum TableModeTypes
        ''' <summary>The pane builds its own table.</summary>
        TableModeOwnTable = 0
        ''' <summary>The rows go into DestTable, after DestTableRow.</summary>
        TableModeInTable = 1
    End Enum

    Public Shared AppearanceLayoutRow As New FieldDescriptor(FieldGroups.AppearanceLayout, "Row", 10)
    Public Shared AppearanceLayoutColumn As New FieldDescriptor(FieldGroups.AppearanceLayout, "Column", 11)
    Public Shared AppearanceLayoutRowSpan As New FieldDescriptor(FieldGroups.AppearanceLayout, "Row Span", 12)
    Public Shared AppearanceLayoutColSpan As New FieldDescriptor(FieldGroups.AppearanceLayout, "Column Span", 13)
    Public Shared AppearanceLayoutColWidths As New FieldDescriptor(FieldGroups.AppearanceLayout, "Column Widths", 20)
    Public Shared ViewAppearanceShowNormal As New FieldDescriptor(FieldGroups.ViewAppearance, "Normal View", 10)
    Public Shared ViewAppearanceShowLayout As New FieldDescriptor(FieldGroups.ViewAppearance, "Layout View", 11)
    Public Shared ViewAppearanceShowDetail As New FieldDescriptor(FieldGroups.ViewAppearance, "Detail View", 12)

    Private m_context As PortalData.DataContext
    Private m_showMode As ISubLayoutPane.ShowModeTypes = ISubLayoutPane.ShowModeTypes.SHOW_NORMAL
    Private m_tableMode As TableModeTypes = TableModeTypes.TableModeOwnTable
    Private m_destTable As HtmlTable
    Private m_destTableRow As HtmlTableRow
    Private m_table As HtmlTableWithColumnSizes
    Private m_hideSubPanes As Boolean = False
    Private m_dataCollection As ICollection
    Private m_containedItem As IPortalItem
    Private m_containedCollection As IList
    Private m_colWidthsFrom As IPortalItem
    Private m_pageSize As Integer = 0
    Private m_pageStartIndex As Integer = 0
    ''' <summary>
    ''' The data items of the last build, read again when a row click posts back.
    ''' </summary>
    Private m_dataList As IList

    Public Event LayoutRepeaterItemCreated(ByVal sender As Object, ByVal args As ILayoutPane.LayoutRepeaterItemEventArgs) Implements ILayoutPane.LayoutRepeaterItemCreated
    Public Event LayoutRepeaterItemDataBound(ByVal sender As Object, ByVal args As ILayoutPane.LayoutRepeaterItemEventArgs) Implements ILayoutPane.LayoutRepeaterItemDataBound
    Public Event LayoutChanged(ByVal sender As Object, ByVal args As ILayoutPane.LayoutChangedEventArgs) Implements ILayoutPane.LayoutChanged
    ''' <summary>
    ''' Raised for a pane added to the layout before it is saved, so the owner can place it.
    ''' </summary>
    Public Event NewLayoutItem(ByVal sender As Object, ByVal args As ILayoutPane.LayoutChangedEventArgs) Implements ILayoutPane.NewLayoutItem
    Public Event Command(ByVal sender As Object, ByVal e As ICommandPane.CommandEventArgs) Implements ILayoutPane.Command
    ''' <summary>
    ''' Raised when a row made clickable (LayoutRepeaterItemEventArgs.RowClickable) is clicked; the
    ''' event's item is the row's data item.
    ''' </summary>
    Public Event ClickRow(ByVal sender As Object, ByVal e As PortalItemEventArgs)

#Region " Properties "

    Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    ''' <summary>
    ''' Read when the rows are built: the first repeat gets it, every other one SHOW_NORMAL.
    ''' </summary>
    Public Property ShowMode() As ISubLayoutPane.ShowModeTypes Implements ISubLayoutPane.ShowMode
        Get
            Return m_showMode
        End Get
        Set(ByVal Value As ISubLayoutPane.ShowModeTypes)
            m_showMode = Value
        End Set
    End Property

    Public Property TableMode() As TableModeTypes
        Get
            Return m_tableMode
        End Get
        Set(ByVal Value As TableModeTypes)
            m_tableMode = Value
        End Set
    End Property

    Public Property DestTable() As HtmlTable
        Get
            Return m_destTable
        End Get
        Set(ByVal Value As HtmlTable)
            m_destTable = Value
        End Set
    End Property

    Public Property DestTableRow() As HtmlTableRow
        Get
            Return m_destTableRow
        End Get
        Set(ByVal Value As HtmlTableRow)
            m_destTableRow = Value
        End Set
    End Property

    ''' <summary>
    ''' When set, the pane builds no rows by itself: its owner builds them with
    ''' CreateChildControlsIntoTable.
    ''' </summary>
    Public Property HideSubPanes() As Boolean
        Get
            Return m_hideSubPanes
        End Get
        Set(ByVal Value As Boolean)
            m_hideSubPanes = Value
        End Set
    End Property

    ''' <summary>
    ''' The data items the rows are repeated for; Nothing builds the rows once, without data.
    ''' </summary>
    Public Property DataCollection() As ICollection
        Get
            Return m_dataCollection
        End Get
        Set(ByVal Value As ICollection)
            m_dataCollection = Value
        End Set
    End Property

    ''' <summary>
    ''' Handed on to the PortalLayoutTemplatePane sub panes, which show this item for this collection.
    ''' </summary>
    Public Property ContainedItem() As IPortalItem
        Get
            Return m_containedItem
        End Get
        Set(ByVal Value As IPortalItem)
            m_containedItem = Value
        End Set
    End Property

    Public Property ContainedCollection() As IList
        Get
            Return m_containedCollection
        End Get
        Set(ByVal Value As IList)
            m_containedCollection = Value
        End Set
    End Property

    ''' <summary>
    ''' The item whose ColWidths setting holds the column widths; the pane's own item when not set.
    ''' </summary>
    Public Property GetColWidthsFrom() As IPortalItem
        Get
            If m_colWidthsFrom Is Nothing AndAlso Not PaneContext Is Nothing Then Return PaneContext.Item
            Return m_colWidthsFrom
        End Get
        Set(ByVal Value As IPortalItem)
            m_colWidthsFrom = Value
        End Set
    End Property

    ''' <summary>
    ''' How many data items the rows are built for, from PageStartIndex; 0 is all of them.
    ''' </summary>
    Public Property PageSize() As Integer
        Get
            Return m_pageSize
        End Get
        Set(ByVal Value As Integer)
            m_pageSize = Value
        End Set
    End Property

    Public Property PageStartIndex() As Integer
        Get
            Return m_pageStartIndex
        End Get
        Set(ByVal Value As Integer)
            m_pageStartIndex = Value
        End Set
    End Property

    Public Property ColWidths() As String()
        Get
            Return ColWidths(GetColWidthsFrom)
        End Get
        Set(ByVal Value As String())
            ColWidths(GetColWidthsFrom) = Value
        End Set
    End Property

    ''' <summary>
    ''' The column widths kept in the item's ColWidths setting, e.g. "25,150,100%"; an empty entry
    ''' leaves its column to the browser.
    ''' </summary>
    Public Shared Property ColWidths(ByVal item As IPortalItem) As String()
        Get
            Dim widths As String = item.Value("ColWidths")
            If widths = "" Then Return New String() {}
            Return widths.Split(","c)
        End Get
        Set(ByVal Value As String())
            item.Value("ColWidths") = String.Join(",", Value)
        End Set
    End Property

    ''' <summary>
    ''' The number of columns the layout takes. With forced, the item's ForceColSpan setting widens
    ''' it: the last cell of every row is then stretched to that many columns.
    ''' </summary>
    Default Public ReadOnly Property ColumnCount(ByVal forced As Boolean) As Integer
        Get
            Dim count As Integer = Width(ArrangeCells())
            If forced Then count = Math.Max(count, ForceColSpan)
            Return count
        End Get
    End Property

    ''' <summary>
    ''' The number of rows the layout takes, which is also the row a pane added below the others gets.
    ''' </summary>
    Public ReadOnly Property MaxRowSpan() As Integer
        Get
            Return ArrangeCells().Count
        End Get
    End Property

    Private ReadOnly Property ForceColSpan() As Integer
        Get
            If PaneContext Is Nothing OrElse PaneContext.Item Is Nothing Then Return 0
            Return PaneContext.Item.ItemSettings.GetIntSetting("ForceColSpan", 0)
        End Get
    End Property

#End Region

#Region " Arrangement "

    ''' <summary>
    ''' Orders layout items by Row, then Column, then their own order.
    ''' </summary>
    Public Class sortByRowColumn
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim itemX As IPortalItem = CType(x, IPortalItem)
            Dim itemY As IPortalItem = CType(y, IPortalItem)
            Dim result As Integer = itemX.ItemSettings.GetIntSetting("Row", 0).CompareTo(itemY.ItemSettings.GetIntSetting("Row", 0))
            If result = 0 Then result = itemX.ItemSettings.GetIntSetting("Column", 0).CompareTo(itemY.ItemSettings.GetIntSetting("Column", 0))
            If result = 0 Then result = itemX.CompareTo(itemY)
            Return result
        End Function
    End Class

    ''' <summary>
    ''' One table cell: the items at one Row and Column (none for a filler cell).
    ''' </summary>
    Protected Class LayoutCell
        Public Column As Integer
        Public ColSpan As Integer = 1
        Public RowSpan As Integer = 1
        Public Items As New ArrayList
    End Class

    ''' <summary>
    ''' The children that are laid out: the active ones the user may see, by Row and Column.
    ''' </summary>
    Protected Overridable Function LayoutItems() As ArrayList
        Dim items As New ArrayList
        If Not PaneContext Is Nothing AndAlso Not PaneContext.Item Is Nothing Then
            For Each child As IPortalItem In PaneContext.Item.Children(PortalItemState.Active)
                If child.IsAccessable Then items.Add(child)
            Next
        End If
        items.Sort(New sortByRowColumn)
        Return items
    End Function

    ''' <summary>
    ''' The rows of the table, each a list of LayoutCells from left to right. Items without Row and
    ''' Column go to the first cell; items at the same place share a cell, which takes the largest
    ''' ColSpan and RowSpan among them. A cell whose place a span from an upper row covers moves
    ''' right to the next free column, and free columns before a cell get empty cells.
    ''' </summary>
    Protected Function ArrangeCells() As ArrayList
        Dim rows As New ArrayList
        Dim cell As LayoutCell = Nothing
        Dim cellRow As Integer = -1
        For Each item As IPortalItem In LayoutItems()
            Dim row As Integer = Math.Max(0, item.ItemSettings.GetIntSetting("Row", 0))
            Dim column As Integer = Math.Max(0, item.ItemSettings.GetIntSetting("Column", 0))
            If cell Is Nothing OrElse row <> cellRow OrElse column <> cell.Column Then
                cell = New LayoutCell
                cell.Column = column
                cellRow = row
                While rows.Count <= row
                    rows.Add(New ArrayList)
                End While
                CType(rows(row), ArrayList).Add(cell)
            End If
            cell.Items.Add(item)
            cell.ColSpan = Math.Max(cell.ColSpan, item.ItemSettings.GetIntSetting("ColSpan", 1))
            cell.RowSpan = Math.Max(cell.RowSpan, item.ItemSettings.GetIntSetting("RowSpan", 1))
            While rows.Count < row + cell.RowSpan
                rows.Add(New ArrayList)
            End While
        Next

        ' For each column, the last row a span covers.
        Dim coveredTo As New Generic.Dictionary(Of Integer, Integer)
        For row As Integer = 0 To rows.Count - 1
            Dim placed As New ArrayList
            Dim column As Integer = 0
            For Each cell In CType(rows(row), ArrayList)
                Do While column < cell.Column OrElse (coveredTo.ContainsKey(column) AndAlso coveredTo(column) >= row)
                    If Not (coveredTo.ContainsKey(column) AndAlso coveredTo(column) >= row) Then
                        Dim filler As New LayoutCell
                        filler.Column = column
                        placed.Add(filler)
                    End If
                    column += 1
                Loop
                cell.Column = column
                For covered As Integer = column To column + cell.ColSpan - 1
                    coveredTo(covered) = row + cell.RowSpan - 1
                Next
                column += cell.ColSpan
                placed.Add(cell)
            Next
            rows(row) = placed
        Next
        Return rows
    End Function

    Private Shared Function Width(ByVal rows As ArrayList) As Integer
        Dim count As Integer = 0
        For Each cells As ArrayList In rows
            If cells.Count > 0 Then
                Dim last As LayoutCell = CType(cells(cells.Count - 1), LayoutCell)
                count = Math.Max(count, last.Column + last.ColSpan)
            End If
        Next
        Return count
    End Function

    ''' <summary>
    ''' Pads widths to cols entries, or cuts it there; Nothing gives cols empty entries.
    ''' </summary>
    Public Shared Function ResolveSizes(ByVal widths As String(), ByVal cols As Integer) As String()
        Dim sizes(cols - 1) As String
        For i As Integer = 0 To cols - 1
            If Not widths Is Nothing AndAlso i < widths.Length Then sizes(i) = widths(i) Else sizes(i) = ""
        Next
        Return sizes
    End Function

#End Region

#Region " Building "

    ''' <summary>
    ''' A table for layout rows. With admin its column widths can be dragged (the new widths post
    ''' back and raise WidthsChanged); the item's Stretch setting makes it full width, and the layout
    ''' show mode draws the cell borders.
    ''' </summary>
    Public Shared Function CreateDestTable(ByVal item As IPortalItem, ByVal admin As Boolean, ByVal mode As ISubLayoutPane.ShowModeTypes) As HtmlTableWithColumnSizes
        Dim table As New HtmlTableWithColumnSizes
        table.ID = PortalHelper.PaneID("t", item)
        table.CellPadding = 0
        table.CellSpacing = 0
        table.Resizable = admin
        If item.ItemSettings.GetBooleanSetting("Stretch", False) Then table.Width = "100%"
        If mode = ISubLayoutPane.ShowModeTypes.SHOW_LAYOUT Then table.Border = 1
        Return table
    End Function

    ''' <summary>
    ''' Builds the rows unless they are built (PortalPane binds its sub pane on the first request).
    ''' The panes in the rows bind their own sub panes.
    ''' </summary>
    Public Overrides Sub DataBind()
        EnsureChildControls()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' Built at Load, so the sub panes exist before postback events are raised.
        MyBase.OnLoad(e)
        EnsureChildControls()
    End Sub

    Protected Overrides Sub CreateChildControls()
        If PaneContext Is Nothing OrElse PaneContext.Item Is Nothing OrElse HideSubPanes Then Return

        Dim design As Boolean = PaneContext.Item.IsAdminable AndAlso ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL
        If TableMode = TableModeTypes.TableModeInTable Then
            CreateChildControlsIntoTable(DestTable, DestTableRow, Not design)
            Return
        End If

        m_table = CreateDestTable(PaneContext.Item, design, ShowMode)
        ' A site has its styles from Init on, as PortalPane.DetermineStyles knows.
        Dim styles As PortalStyles = PaneContext.Site.Styles
        If Not styles Is Nothing Then
            Dim style As PortalStyles.PortalStyleReference = styles.ThemedStyle(PaneContext.Item, PortalStyleThemeComponent.Layout, PaneContext.Item, PaneContext, "LayoutTableClass", True)
            If Not style Is Nothing Then m_table.Attributes("class") = style.CSSClass
        End If
        Controls.Add(m_table)
        CreateChildControlsIntoTable(m_table, Nothing, Not design)
        m_table.Widths = ResolveSizes(ColWidths, ColumnCount(True))
        If design Then AddHandler m_table.WidthsChanged, AddressOf TableWidthsChanged
    End Sub

    ''' <summary>
    ''' Builds the layout rows into table after row (at its end when row is Nothing): once, or once
    ''' for every data item of DataCollection from PageStartIndex on (PageSize of them, 0 for all).
    ''' The first repeat gets ShowMode unless plainRows is set; the others are built in SHOW_NORMAL.
    ''' An empty collection still gives one row without data when the layout is being designed.
    ''' Returns, for every repeat, its panes as a Control().
    ''' </summary>
    Public Function CreateChildControlsIntoTable(ByVal table As HtmlTable, ByVal row As HtmlTableRow, ByVal plainRows As Boolean) As Array()
        Dim arrangement As ArrayList = ArrangeCells()
        Dim insertAt As Integer = table.Rows.Count
        If Not row Is Nothing Then
            For i As Integer = 0 To table.Rows.Count - 1
                If table.Rows(i) Is row Then insertAt = i + 1
            Next
        End If

        m_dataList = Nothing
        Dim first As Integer = 0
        Dim last As Integer = 0
        If Not DataCollection Is Nothing Then
            If TypeOf DataCollection Is IList Then
                m_dataList = CType(DataCollection, IList)
            Else
                m_dataList = New ArrayList(DataCollection)
            End If
            first = Math.Max(0, PageStartIndex)
            last = m_dataList.Count - 1
            If PageSize > 0 Then last = Math.Min(last, first + PageSize - 1)
            If last < first AndAlso Not plainRows Then last = first
        End If

        Dim repeats As New ArrayList
        For index As Integer = first To last
            Dim mode As ISubLayoutPane.ShowModeTypes = ShowMode
            If plainRows OrElse index > first Then mode = ISubLayoutPane.ShowModeTypes.SHOW_NORMAL
            repeats.Add(CreateRepeat(table, insertAt, arrangement, index, mode))
        Next
        Return CType(repeats.ToArray(GetType(Array)), Array())
    End Function

    ''' <summary>
    ''' The rows for one data item. The row event (Ctrl Nothing, raised only with a data item) comes
    ''' first, then the created and data bound events of every sub pane; the rows join the table only
    ''' after them, so the sub panes load with what the handlers set.
    ''' </summary>
    Private Function CreateRepeat(ByVal table As HtmlTable, ByRef insertAt As Integer, ByVal arrangement As ArrayList, ByVal index As Integer, ByVal mode As ISubLayoutPane.ShowModeTypes) As Control()
        Dim dataItem As IPortalItem = Nothing
        If Not m_dataList Is Nothing AndAlso index < m_dataList.Count Then dataItem = CType(m_dataList(index), IPortalItem)

        Dim args As New ILayoutPane.LayoutRepeaterItemEventArgs
        args.Item = PaneContext.Item
        args.DataItem = dataItem
        args.DataItemList = m_dataList
        args.DataItemIndex = index
        If Not dataItem Is Nothing Then
            args.Context = New PortalData.DataContext(PaneContext, PaneContext.Item, dataItem, Me)
            RaiseEvent LayoutRepeaterItemDataBound(Me, args)
        End If

        ' Pane IDs carry the owning pane's ID and the index, as one item has a pane in every repeat.
        Dim owner As PortalPane = PortalPane.GetPortalPane(Me)
        Dim key As String = CStr(index)
        If Not owner Is Nothing Then key = owner.ID & "_" & key

        Dim forced As Integer = ForceColSpan
        Dim panes As New ArrayList
        Dim htmlRows As New ArrayList
        For Each cells As ArrayList In arrangement
            Dim htmlRow As New HtmlTableRow
            For Each cell As LayoutCell In cells
                Dim td As New HtmlTableCell
                td.VAlign = "top"
                Dim span As Integer = cell.ColSpan
                If cell Is cells(cells.Count - 1) AndAlso forced > cell.Column + span Then span = forced - cell.Column
                If span > 1 Then td.ColSpan = span
                If cell.RowSpan > 1 Then td.RowSpan = cell.RowSpan
                For Each item As IPortalItem In cell.Items
                    Dim pane As New PortalPane(Me, New PortalData.DataContext(PaneContext, item, dataItem, Nothing), mode, PortalFieldTypes.All)
                    pane.ID = PortalHelper.PaneID("i", item, key)
                    If TypeOf pane.SubPane Is Control Then
                        args.Item = item
                        args.Ctrl = CType(pane.SubPane, Control)
                        args.Context = New PortalData.DataContext(PaneContext, item, dataItem, args.Ctrl)
                        args.HideCell = False
                        args.CellClass = Nothing
                        ConnectSubPane(pane.SubPane)
                        RaiseEvent LayoutRepeaterItemCreated(Me, args)
                        RaiseEvent LayoutRepeaterItemDataBound(Me, args)
                        If args.HideCell Then pane.Visible = False
                        If args.CellClass <> "" Then td.Attributes("class") = args.CellClass
                    End If
                    td.Controls.Add(pane)
                    panes.Add(pane)
                Next
                htmlRow.Cells.Add(td)
            Next
            htmlRows.Add(htmlRow)
        Next

        Dim argument As String = "row:" & CStr(index)
        For Each htmlRow As HtmlTableRow In htmlRows
            If args.RowClass <> "" Then htmlRow.Attributes("class") = args.RowClass
            If args.HideAllRows Then htmlRow.Visible = False
            If args.RowClickable Then
                htmlRow.Style("cursor") = "pointer"
                ' The postback reference needs the page, which the rows only reach later.
                AddHandler htmlRow.PreRender, Sub(sender As Object, e As EventArgs) CType(sender, HtmlTableRow).Attributes("onclick") = Page.ClientScript.GetPostBackEventReference(Me, argument)
            End If
            table.Rows.Insert(insertAt, htmlRow)
            insertAt += 1
        Next
        Return CType(panes.ToArray(GetType(Control)), Control())
    End Function

    ''' <summary>
    ''' Follows the events of a sub pane: those of a layout pane are passed up, as are the commands
    ''' of a command pane. A template pane gets the contained item and collection.
    ''' </summary>
    Private Sub ConnectSubPane(ByVal subPane As Object)
        If TypeOf subPane Is PortalLayoutTemplatePane Then
            CType(subPane, PortalLayoutTemplatePane).ContainedItem = ContainedItem
            CType(subPane, PortalLayoutTemplatePane).ContainedCollection = ContainedCollection
        End If
        If TypeOf subPane Is ILayoutPane Then
            AddHandler CType(subPane, ILayoutPane).LayoutRepeaterItemDataBound, AddressOf OnSubItemDataBound
            AddHandler CType(subPane, ILayoutPane).LayoutChanged, AddressOf OnSubLayoutChanged
            AddHandler CType(subPane, ILayoutPane).Command, AddressOf OnCommand
        ElseIf TypeOf subPane Is ICommandPane Then
            AddHandler CType(subPane, ICommandPane).Command, AddressOf OnCommand
        End If
    End Sub

    Private Sub OnSubItemDataBound(ByVal sender As Object, ByVal e As ILayoutPane.LayoutRepeaterItemEventArgs)
        RaiseEvent LayoutRepeaterItemDataBound(sender, e)
    End Sub

    Private Sub OnSubLayoutChanged(ByVal sender As Object, ByVal e As ILayoutPane.LayoutChangedEventArgs)
        RaiseEvent LayoutChanged(sender, e)
    End Sub

    Private Sub OnCommand(ByVal sender As Object, ByVal e As ICommandPane.CommandEventArgs)
        RaiseEvent Command(sender, e)
    End Sub

    ''' <summary>
    ''' Builds the pane's own table again. In TableModeInTable the rows are the owner's, who builds
    ''' them again on LayoutChanged.
    ''' </summary>
    Protected Overridable Sub RebuildLayout()
        If TableMode = TableModeTypes.TableModeOwnTable Then
            PortalHelper.DisposeOfControls(Me)
            ChildControlsCreated = False
            EnsureChildControls()
        End If
    End Sub

    Private Sub TableWidthsChanged(ByVal sender As Object, ByVal e As EventArgs)
        ColWidths = CType(sender, HtmlTableWithColumnSizes).Widths
        GetColWidthsFrom.Save()
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        MyBase.OnPreRender(e)
        ' The pane's client script sizes the columns of this table.
        Dim owner As PortalPane = PortalPane.GetPortalPane(Me)
        If Not owner Is Nothing AndAlso Not m_table Is Nothing Then owner.ChildLayoutClientID = m_table.ClientID
    End Sub

    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        If eventArgument.StartsWith("row:") AndAlso Not m_dataList Is Nothing Then
            Dim index As Integer = PortalHelper.SafeCInt(eventArgument.Substring(4), -1)
            If index >= 0 AndAlso index < m_dataList.Count Then
                RaiseEvent ClickRow(Me, New PortalItemEventArgs(CType(m_dataList(index), IPortalItem)))
            End If
        End If
    End Sub

#End Region

#Region " Administration "

    Public ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As ArrayList Implements IPortalAdminableControl.GetAdminFieldList
        Get
            Dim fields As New ArrayList
            If context.Item.IsAdminable Then
                GetLayoutHorizontalAdminFieldList(fields, context.Item, context)
                context.Site.Styles.CreateStyleChoice(fields, context.Item, PortalStyleThemeComponent.Layout, "LayoutTableClass", FieldGroups.AppearanceStyleLayout, context)
            End If
            Return fields
        End Get
    End Property

    ''' <summary>
    ''' The fields of a layout's columns.
    ''' </summary>
    Public Shared Sub GetLayoutHorizontalAdminFieldList(ByVal content As IList, ByVal item As IPortalItem, ByVal context As PortalData.DataContext)
        content.Add(New PortalField(item, "ColWidths", AppearanceLayoutColWidths, -1, False, False))
    End Sub

    ''' <summary>
    ''' Where a pane of the layout is placed.
    ''' </summary>
    Public Overridable ReadOnly Property GetSubItemAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext) As ArrayList Implements IPortalAdminableContainer.GetSubItemAdminFieldList
        Get
            Dim fields As New ArrayList
            If PaneContext.Item.IsAdminable Then
                fields.Add(New PortalFieldInteger(item, "Row", AppearanceLayoutRow, 3, False, False))
                fields.Add(New PortalFieldInteger(item, "Column", AppearanceLayoutColumn, 3, False, False))
                fields.Add(New PortalFieldInteger(item, "RowSpan", AppearanceLayoutRowSpan, 3, False, False))
                fields.Add(New PortalFieldInteger(item, "ColSpan", AppearanceLayoutColSpan, 3, False, False))
            End If
            Return fields
        End Get
    End Property

    Public Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
        Return False
    End Function

    ''' <summary>
    ''' A pane of the layout changed: the layout is built again, and True tells the pane so.
    ''' </summary>
    Public Overridable Function SubItemAdminChanged(ByVal item As IPortalItem) As Boolean Implements IPortalAdminableContainer.SubItemAdminChanged
        Dim args As New ILayoutPane.LayoutChangedEventArgs
        args.Item = item
        RaiseEvent LayoutChanged(Me, args)
        RebuildLayout()
        Return True
    End Function

    Public Sub EnumerateToolbarControls(ByVal toolbarControls As PortalToolbarControlCollection) Implements IPortalAdminableToolbarControl.EnumerateToolbarControls
        toolbarControls.Add(New PortalToolbarControl("pane_new", "", "Add Pane", True, AddressOf AddButton_Click, Nothing))
    End Sub

    ''' <summary>
    ''' Adds a new pane below the others, in the first column, unless a NewLayoutItem handler places
    ''' it elsewhere.
    ''' </summary>
    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As PortalActionButtonClickEventArgs)
        Dim args As New ILayoutPane.LayoutChangedEventArgs
        Dim row As Integer = MaxRowSpan
        args.Item = PaneContext.Item.CreateChildItem("NewPane")
        args.Item.InheritsFromName = "Standard.PortalNewPane"
        PortalItemHelper.ConnectInheritance(args.Item, Inheritance.ConnectAll)
        args.Item.ItemSettings.SetSetting("Row", row)
        args.Item.ItemSettings.SetSetting("Column", 0)
        RaiseEvent NewLayoutItem(Me, args)
        PortalItemHelper.SaveRecursive(args.Item)
        RaiseEvent LayoutChanged(Me, args)
        RebuildLayout()
    End Sub

    ''' <summary>
    ''' Adds a button for each of modes (SHOW_ALL stands for all three) that switches a pane to that
    ''' show mode; the handler gets the mode's name as CommandName. The button of the current mode is
    ''' disabled.
    ''' </summary>
    Public Shared Sub AddShowModeAdminButtons(ByVal list As IList, ByVal context As PortalData.DataContext, ByVal mode As ISubLayoutPane.ShowModeTypes, ByVal handler As PortalFieldButton.ClickEventHandler, ByVal ParamArray modes() As ISubLayoutPane.ShowModeTypes)
        For Each buttonMode As ISubLayoutPane.ShowModeTypes In modes
            Select Case buttonMode
                Case ISubLayoutPane.ShowModeTypes.SHOW_ALL
                    AddShowModeAdminButtons(list, context, mode, handler, ISubLayoutPane.ShowModeTypes.SHOW_NORMAL, ISubLayoutPane.ShowModeTypes.SHOW_LAYOUT, ISubLayoutPane.ShowModeTypes.SHOW_DETAIL)
                Case Else
                    Dim description As FieldDescriptor = ViewAppearanceShowNormal
                    If buttonMode = ISubLayoutPane.ShowModeTypes.SHOW_LAYOUT Then description = ViewAppearanceShowLayout
                    If buttonMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL Then description = ViewAppearanceShowDetail
                    Dim button As New PortalFieldActionButton(context.Item, buttonMode.ToString(), description, "Styles/Standard/Layout/Icons/" & buttonMode.ToString().ToLower() & ".gif", handler)
                    button.Enabled = (buttonMode <> mode)
                    list.Add(button)
            End Select
        Next
    End Sub

#End Region

    ''' <summary>
    ''' A table that writes its column widths as col elements. When Resizable it also keeps them in a
    ''' hidden field that the client's column sizing rewrites; a changed value raises WidthsChanged
    ''' on postback.
    ''' </summary>
    Public Class HtmlTableWithColumnSizes
        Inherits HtmlTable
        Implements IPostBackDataHandler

        Private m_widths As String() = New String() {}
        Public Resizable As Boolean = False

        Public Event WidthsChanged As EventHandler

        Public Property Widths() As String()
            Get
                Return m_widths
            End Get
            Set(ByVal Value As String())
                m_widths = Value
            End Set
        End Property

        Protected Overrides Sub RenderChildren(ByVal writer As HtmlTextWriter)
            If m_widths.Length > 0 Then
                writer.RenderBeginTag(HtmlTextWriterTag.Colgroup)
                For Each columnWidth As String In m_widths
                    Dim size As Object = PortalHelper.SafeCWebUnit(columnWidth, Nothing)
                    If Not size Is Nothing Then writer.AddStyleAttribute(HtmlTextWriterStyle.Width, size.ToString())
                    writer.RenderBeginTag("col")
                    writer.RenderEndTag()
                Next
                writer.RenderEndTag()
            End If
            MyBase.RenderChildren(writer)
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            MyBase.Render(writer)
            If Resizable Then
                writer.AddAttribute(HtmlTextWriterAttribute.Type, "hidden")
                writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
                writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID & "_widths")
                writer.AddAttribute(HtmlTextWriterAttribute.Value, String.Join(",", m_widths))
                writer.RenderBeginTag(HtmlTextWriterTag.Input)
                writer.RenderEndTag()
            End If
        End Sub

        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim posted As String = postCollection(postDataKey)
            If posted Is Nothing OrElse posted = String.Join(",", m_widths) Then Return False
            m_widths = posted.Split(","c)
            Return True
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            RaiseEvent WidthsChanged(Me, EventArgs.Empty)
        End Sub
    End Class

End Class
