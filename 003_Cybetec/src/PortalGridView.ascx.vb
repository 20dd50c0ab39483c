' Shows a list of portal items as a grid whose header, body and footer are each a layout section,
' stored as the "Header", "Body" and "Footer" sub items of the pane's item. CreateChildControls
' sorts the collection, settles the selection and page start, then builds a header and body pair
' for each header group, plus an optional footer, into one destination table. ItemDataBound
' decides row by row which buttons and fields are shown and enabled. Item_Command turns sort,
' paging, save and delete commands into state changes followed by DataBind. AutoCreateFields
' writes the section items from the pane's settings, and view state carries the editing item, page
' start, show mode and sort across postbacks.
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports WebControls = System.Web.UI.WebControls

''' <summary>
''' The interfaces let a parent read and set the collection, the editing and highlighted items and
''' the show mode, have the rows rendered to XML, and hear commands through the Command event, which
''' this class raises for every command it does not consume itself.
''' </summary>
<PortalSelectableInDetailMode(), PortalPane.PortalPaneBlockType()> _
Public Class PortalGridView
    Inherits UserControl
    Implements IPortalItemControl, IPortalAdminableControl, IPortalAdminableControlWithButtons, IPortalListView, _
        IPortalXMLRenderableControl, ICommandPane, ISubLayoutPane
    ''' <summary>
    ''' The list being displayed, as set through Collection; it may be Nothing. Its entries are
    ''' treated as IPortalItem everywhere, and paging indexes refer to its sorted copy.
    ''' </summary>
    Protected m_collection As IList
    ''' <summary>
    ''' Declared WithEvents so that the NewLayoutItem handler in NewLayoutItemPrep follows whichever
    ''' header layout was built last; every header group replaces it during CreateChildControls.
    ''' </summary>
    Protected WithEvents m_headerLayout As PortalLayoutPane
    ''' <summary>
    ''' Footer layout built by CreateChildControls when ShowFooter is set; it stays Nothing
    ''' otherwise and is then skipped when column spans are synchronised.
    ''' </summary>
    Protected WithEvents m_footerLayout As PortalLayoutPane
    ''' <summary>
    ''' Body layout of the last group built; BodyLayout_ClickRow and NewLayoutItemPrep attach
    ''' through WithEvents, and TableWidthsChanged copies resized widths into it.
    ''' </summary>
    Protected WithEvents m_bodyLayout As PortalLayoutPane
    ''' <summary>
    ''' Section cells holding the header, body and footer panes; after all rows are built each gets
    ''' the common column count as its ColSpan.
    ''' </summary>
    Protected m_sectionCellHeader As HtmlTableCell
    Protected m_sectionCellBody As HtmlTableCell
    Protected m_sectionCellFooter As HtmlTableCell
    ''' <summary>
    ''' Row controls returned by the body layout; each body group replaces the value, so after
    ''' building it holds the rows of the last group, which RenderToXML walks.
    ''' </summary>
    Protected m_ctrlsInRows() As Array
    ''' <summary>
    ''' Private event behind ICommandPane.Command; every command this grid does not fully handle,
    ''' and every selection change, is forwarded through it.
    ''' </summary>
    Private Event ItemCommand As ICommandPane.CommandEventHandler Implements ICommandPane.Command
    Protected m_enabled As Boolean = True
    ''' <summary>
    ''' -1 means no row is being edited; the value is kept in view state so an edit survives a
    ''' postback.
    ''' </summary>
    Protected m_editingItemID As Integer = -1
    ''' <summary>
    ''' Explicit highlight, used by HighlightedItem only when no item is being edited.
    ''' </summary>
    Protected m_highlightedItem As IPortalItem
    ''' <summary>
    ''' Zero-based index, into the sorted list, of the first record on the current page;
    ''' EnsurePageIndexValid keeps it within the collection.
    ''' </summary>
    Protected m_pageStartIndex As Integer = 0
    ''' <summary>
    ''' Saved in view state; CreateChildControls only honours a non-normal mode when the pane item
    ''' is adminable.
    ''' </summary>
    Protected m_showMode As ISubLayoutPane.ShowModeTypes
    Protected m_sortBy As String
    ''' <summary>
    ''' 1 or -1 sorts by m_sortBy through PortalItemSorter, 0 leaves the collection in its own
    ''' order; the sort command cycles 1, -1, 0.
    ''' </summary>
    Private m_sortByPolarity As Integer
    ''' <summary>
    ''' Created in OnLoad only for adminable items and registered as a site popup, so any handler
    ''' reaching it assumes an adminable pane.
    ''' </summary>
    Protected WithEvents m_layoutWizard As PortalWizard

    ''' <summary>
    ''' Shared by all instances; it renders the row controls to XML and adds its own entries to the
    ''' admin field list.
    ''' </summary>
    Private Shared m_xmlRendererHelper As New PortalXMLRendererControlHelper(PortalXMLRendererControlHelper.ModeFlags.Container)

    ''' <summary>
    ''' Context that gives the pane item, the site and its styles; most members read
    ''' PaneContext.Item and expect it to be set.
    ''' </summary>
    Private m_context As PortalData.DataContext

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region " Config Data "
    ''' <summary>
    ''' Shared actions looked up per row; which one a row uses depends on whether the row is being
    ''' edited, is the selected one, or neither.
    ''' </summary>
    Protected Shared m_clickRowAction As New PortalAction("ClickRow", FieldGroups.ActionClickRow)
    Protected Shared m_clickSelectedRowAction As New PortalAction("ClickSelectedRow", FieldGroups.ActionClickSelectedRow)
    Protected Shared m_clickEditRowAction As New PortalAction("ClickEditRow", FieldGroups.ActionClickEditRow)

#Region "Field Descriptors"
    ''' <summary>
    ''' Descriptors pairing each admin field in GetAdminFieldList with its group and caption.
    ''' </summary>
    Public Shared ViewOptionsPageSize As FieldDescriptor = New FieldDescriptor(FieldGroups.ViewOptions, "Page Size", 10)
    Public Shared ViewOptionsEnsureSelectedRow As FieldDescriptor = New FieldDescriptor(FieldGroups.ViewOptions, "Ensure Selected Row", 20)
    Public Shared ViewOptionsEditingAll As FieldDescriptor = New FieldDescriptor(FieldGroups.ViewOptions, "Always (Multiple) Edit", 30)
    Public Shared ViewOptionsDisableDeleteDuringEdit As FieldDescriptor = New FieldDescriptor(FieldGroups.ViewOptions, "Disable delete during edit", 40)

    Public Shared ViewHeaderShowListHeader As FieldDescriptor = New FieldDescriptor(FieldGroups.ViewHeader, "Show Header", 10)
    Public Shared ViewHeaderHeaderRepeatCount As FieldDescriptor = New FieldDescriptor(FieldGroups.ViewHeader, "Header Repeat Count", 20)
    Public Shared ViewHeaderHeaderPageBreaks As FieldDescriptor = New FieldDescriptor(FieldGroups.ViewHeader, "Header Page Breaks", 30)

    Public Shared ViewFooterShowListFooter As FieldDescriptor = New FieldDescriptor(FieldGroups.ViewFooter, "Show Footer", 100)

    Public Shared ViewOptionsMaxItems As FieldDescriptor = New FieldDescriptor(FieldGroups.ViewOptions, "Maximum Items", 100)

    ''' <summary>
    ''' Has no field group; it captions the layout wizard button that AdminButtons returns.
    ''' </summary>
    Public Shared ViewAppearanceWizard As FieldDescriptor = New FieldDescriptor(CType(Nothing, FieldSubGroup), "Show Grid Wizard", 100)
    Public Shared AppearanceOptionsStretch As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearanceOptions, "Stretch Contents", 100)
#End Region

#End Region

#Region " Methods "
    ''' <summary>
    ''' Drops references to the collection, section cells, highlight and wizard before the base
    ''' disposal, so the disposed control no longer holds them.
    ''' </summary>
    Public Overrides Sub Dispose()
        m_collection = Nothing
        m_headerLayout = Nothing
        m_footerLayout = Nothing
        m_sectionCellHeader = Nothing
        m_sectionCellBody = Nothing
        m_sectionCellFooter = Nothing
        m_highlightedItem = Nothing
        m_layoutWizard = Nothing

        ' Cleared through the overridable property so a subclass that overrides PaneContext sees
        ' the reset as well.
        PaneContext = Nothing

        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Writes each row of controls built by the last CreateChildControls to XML; before any
    ''' controls are built m_ctrlsInRows is Nothing and nothing is written.
    ''' </summary>
    Public Sub RenderToXML(ByVal renderer As PortalXMLRenderer) Implements IPortalXMLRenderableControl.RenderToXML
        If Not m_ctrlsInRows Is Nothing Then
            Dim columns() As Control
            For Each columns In m_ctrlsInRows
                m_xmlRendererHelper.RenderToXML(renderer, PaneContext, columns)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Saves view state.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        ' Six slots: the five fields that must survive a postback, then the base class state,
        ' which LoadViewState reads back by the same indexes.
        Dim state() As Object = New Object(5) {}
        state(0) = m_editingItemID
        state(1) = m_pageStartIndex
        state(2) = m_showMode
        state(3) = m_sortBy
        state(4) = m_sortByPolarity
        ' The base state goes last so the indexes of this control's own fields stay fixed.
        state(5) = MyBase.SaveViewState
        Return state
    End Function

    ''' <summary>
    ''' Loads view state
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        ' Expects the array built by SaveViewState; on a first request savedState is Nothing and
        ' every field keeps its declared default.
        Dim state() As Object = savedState

        If Not savedState Is Nothing Then
            ' The slots are read in the same order SaveViewState wrote them; changing one side
            ' without the other mixes up the values.
            m_editingItemID = CInt(state(0))
            m_pageStartIndex = state(1)
            m_showMode = state(2)
            m_sortBy = state(3)
            m_sortByPolarity = state(4)

            ' Base view state is restored from the final slot.
            MyBase.LoadViewState(state(5))
        End If
    End Sub

    ''' <summary>
    ''' Sets or returns whether or not this control is enabled. This control is not enabled if
    ''' the things on the page are just read-only. If disabled only views will work, and then will
    ''' be display only.
    ''' </summary>
    Public Property Enabled As Boolean Implements IPortalListView.Enabled
        Get
            Return m_enabled
        End Get
        Set(ByVal Value As Boolean)
            m_enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets or returns the ID of the item in the collection that is being edited.
    ''' If no item is being edited, this is -1.
    ''' </summary>
    Public Property EditingItemID As Integer
        Get
            Return m_editingItemID
        End Get
        Set(ByVal newEditingItemID As Integer)
            ' Stored before the page adjustment, because EnsureItemIsOnPage looks the item up by
            ' ID in the sorted collection.
            m_editingItemID = newEditingItemID

            ' If an item ID is set, then ensure that the item will be shown.
            If Not (newEditingItemID = -1) And Not EditingAll Then
                EnsureItemIsOnPage(newEditingItemID)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns whether all (multiple) items are able to be edited in the UI at once.
    ''' </summary>
    Public ReadOnly Property EditingAll As Boolean
        Get
            ' Without a context or item the getter ends without a Return, and Visual Basic then
            ' returns False.
            If (Not PaneContext Is Nothing) AndAlso (Not PaneContext.Item Is Nothing) Then
                ' Read from the item's settings on every call, so changing the EditingAll admin
                ' field takes effect on the next build.
                Return PaneContext.Item.ItemSettings.GetBooleanSetting("EditingAll", False)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sets or gets the item currently being edited. Getting
    ''' returns the item in the Collection of items pointed
    ''' to by the EditingItemID and can return nothing. Setting
    ''' sets the EditingItemID to the appropriate value. If nothing
    ''' is passed to set, EditingItemID is set to -1 (nothing being
    ''' edited)
    ''' </summary>
    Public Property EditingItem As IPortalItem Implements IPortalListView.EditingItem
        Get
            ' Finds the edited item by a linear scan for the first entry whose ItemID equals
            ' EditingItemID; Nothing entries are skipped and -1 never matches an item here in
            ' practice.
            If (Not m_collection Is Nothing) Then
                For Each row As IPortalItem In m_collection
                    If (Not row Is Nothing) AndAlso row.ItemID = EditingItemID Then
                        Return row
                    End If
                Next
                Return Nothing
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal newItem As IPortalItem)
            ' Passing Nothing ends editing by storing -1, which leaves the page where it is.
            If (newItem Is Nothing) Then
                EditingItemID = -1
            Else
                ' The edited item also becomes the highlight, so it stays highlighted once editing
                ' ends.
                HighlightedItem = newItem
                ' Going through EditingItemID moves the page so the edited item is visible when
                ' EditingAll is off.
                EditingItemID = newItem.ItemID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets the collection of portal items that is contained by
    ''' this control instance. Underlies the Collection property. Typically
    ''' set by the parent control or page it is placed on.
    ''' </summary>
    Public Property Collection As IList Implements IPortalListView.Collection
        Get
            Return m_collection
        End Get
        Set(ByVal newCollection As IList)
            ' The grid keeps this list as given; sorting in CreateChildControls and
            ' SortedCollection works on copies.
            m_collection = newCollection
        End Set
    End Property

    ''' <summary>
    ''' Returns the highlighted item. Because at any time a field item has
    ''' special formating, there is only ever one field item highlighted. This is
    ''' a convenience property for that item, primarily used by the parent container
    ''' or page for directed action buttons.
    ''' </summary>
    Public Property HighlightedItem As IPortalItem Implements IPortalListView.HighlightedItem
        Get
            ' The item being edited wins over the stored highlight, so while a row is in edit mode
            ' it is also the highlighted row.
            Dim currentItem As IPortalItem = EditingItem
            If currentItem Is Nothing Then
                Return m_highlightedItem
            Else
                Return currentItem
            End If
        End Get
        Set(ByVal Value As IPortalItem)
            m_highlightedItem = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets or gets the page size, if set to zero then there is no page size limit.
    ''' </summary>
    Public Property PageSize As Integer
        Get
            ' With no context the getter returns the Integer default, 0, which means no page
            ' limit.
            If (Not PaneContext Is Nothing) AndAlso (Not PaneContext.Item Is Nothing) Then
                ' Stored as a setting of the pane item, so the value persists with the item
                ' instead of in view state.
                Return PaneContext.Item.ItemSettings.GetIntSetting("PageSize", 0)
            End If
        End Get
        Set(ByVal Value As Integer)
            ' Requires PaneContext and its Item to be set; unlike the getter it does not check for
            ' Nothing.
            PaneContext.Item.ItemSettings.SetSetting("PageSize", Value)
        End Set
    End Property

    ''' <summary>
    ''' Gets the index of the first item available on the page being displayed
    ''' </summary>
    Public Property PageStartIndex As Integer
        Get
            Return m_pageStartIndex
        End Get
        Set(ByVal Value As Integer)
            ' Not range checked here; callers follow changes with EnsurePageIndexValid.
            m_pageStartIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets the show mode for this pane
    ''' </summary>
    Public Property ShowMode As ISubLayoutPane.ShowModeTypes Implements ISubLayoutPane.ShowMode
        Get
            Return m_showMode
        End Get
        Set(ByVal Value As ISubLayoutPane.ShowModeTypes)
            ' Feeds the mode passed to the header, body and footer layouts and decides whether the
            ' admin-only section rows are visible.
            m_showMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the currently active Sort By field
    ''' </summary>
    Public Property SortByField As String
        Get
            Return m_sortBy
        End Get
        Set(ByVal Value As String)
            ' Holds the DataField of a heading; the sort command sets it and CreateChildControls
            ' sorts by it.
            m_sortBy = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the currently active Sort By field polarity (true means decending).
    ''' </summary>
    Public Property SortByFieldPolarity As Integer
        Get
            ' Only 1, -1 and 0 are produced by the sort command; despite the summary, this is an
            ' integer, not a Boolean.
            Return m_sortByPolarity
        End Get
        Set(ByVal Value As Integer)
            m_sortByPolarity = Value
        End Set
    End Property

#End Region

#Region "Pane Items and ongoing action items"
    ''' <summary>
    ''' Hook called each time a section item is fetched, before it is used; empty here so a subclass
    ''' can adjust the item.
    ''' </summary>
    Protected Overridable Sub PrepareSubItem(ByVal item As IPortalItem)
    End Sub

    ''' <summary>
    ''' Hook called with a section item and its freshly created pane before that pane builds its
    ''' rows; empty here.
    ''' </summary>
    Protected Overridable Sub PrepareSubPane(ByVal item As IPortalItem, ByVal pane As Control)
    End Sub

    ReadOnly Property HeaderItem As IPortalItem
        Get
            ' Fetches the "Header" sub item with the create flag set, as AutoCreateFields does for
            ' sections that must exist, and passes it through PrepareSubItem on every read.
            Dim subItem As IPortalItem = PortalItemHelper.GetSubItem(PaneContext.Item, "Header", True, "Standard.PortalGridSection", Nothing)
            PrepareSubItem(subItem)
            Return subItem
        End Get
    End Property

    ReadOnly Property FooterItem As IPortalItem
        Get
            ' Same lookup as HeaderItem for the "Footer" section.
            Dim subItem As IPortalItem = PortalItemHelper.GetSubItem(PaneContext.Item, "Footer", True, "Standard.PortalGridSection", Nothing)
            PrepareSubItem(subItem)
            Return subItem
        End Get
    End Property

    ReadOnly Property BodyItem As IPortalItem
        Get
            ' Same lookup as HeaderItem for the "Body" section; BuildGridAreas and the body panes
            ' read it on every build.
            Dim subItem As IPortalItem = PortalItemHelper.GetSubItem(PaneContext.Item, "Body", True, "Standard.PortalGridSection", Nothing)
            PrepareSubItem(subItem)
            Return subItem
        End Get
    End Property

    ReadOnly Property LayoutTableClass As String
        Get
            ' Returns an empty string when there is no context or item, so callers need no Nothing
            ' check.
            If (Not PaneContext Is Nothing) AndAlso (Not PaneContext.Item Is Nothing) Then
                Return PaneContext.Item.Value("LayoutTableClass", "")
            End If

            Return ""
        End Get
    End Property

    ReadOnly Property FieldClass As String
        Get
            If (Not PaneContext Is Nothing) AndAlso (Not PaneContext.Item Is Nothing) Then
                ' The row surround style name; ItemDataBound uses it as the cell class for rows
                ' without a data item when a themed surround style exists.
                Return PaneContext.Item.Value("FieldSurroundStyle", "")
            End If

            Return ""
        End Get
    End Property

    ReadOnly Property AlwaysSelect As Boolean
        Get
            ' When True, CreateChildControls and the paging commands always keep some row
            ' selected; requires a context with an item.
            Return PaneContext.Item.ItemSettings.GetBooleanSetting("AlwaysSelect", False)
        End Get
    End Property

    ReadOnly Property DisableEditDuringDelete As Boolean
        Get
            ' Read by the delete button rule in ItemDataBound, which hides delete while a single
            ' row is being edited when this is set.
            Return PaneContext.Item.ItemSettings.GetBooleanSetting("DisableEditDuringDelete", False)
        End Get
    End Property

#End Region

#Region " Automatic Layout "
    ''' <summary>
    ''' Creates and places, or deletes, one field item of a section plus its heading, and returns
    ''' the field item or Nothing when it was removed. The ByRef col and row are advanced by
    ''' colIncrement and rowIncrement only when the field is added; a vertical heading also moves
    ''' col by one. Widths go into newwidths, keeping the width an existing item had under its old
    ''' column. Example: field "Amount:Decimal" at col 2 with colIncrement 1 in a horizontal layout
    ''' gives an item with DataField "Amount", Column 2, and leaves col at 3.
    ''' </summary>
    Private Shared Function AutoCreateRemovefield(ByVal m_paneItem As IPortalItem, ByVal section As IPortalItem, ByRef col As Integer, ByRef row As Integer, _
                    ByVal colIncrement As Integer, ByVal rowIncrement As Integer, ByVal field As String, ByVal add As Boolean, ByVal heading As IPortalItem, _
                    ByVal bHeadings As Boolean, ByVal headingRow As Integer, ByVal layout As LayoutTypes, ByVal classname As String, ByVal aspFilename As String, _
                    ByVal dataType As String, ByVal defaultWidth As String, ByVal defaultHeadingWidth As String, ByVal oldwidths() As String, _
                    ByVal newwidths As IList) As IPortalItem
        ' True if the layout is vertical, if this is the case we change what we do a lt as labels and new columns
        ' are added for the fields as we move though.
        Dim vertical As Boolean = layout = LayoutTypes.Vertical

        ' A field may carry its data type after the first colon; with no colon the suggested type
        ' is based on "String".
        Dim datatype_idx As Integer
        Dim dataField As String = "String"
        datatype_idx = field.IndexOf(":"c)
        If datatype_idx >= 0 Then
            ' "Price:Decimal" splits into field "Price" and dataField "Decimal"; a trailing colon
            ' leaves an empty type name.
            dataField = field.Substring(datatype_idx + 1)
            field = field.Substring(0, datatype_idx)
        End If

        ' Do the label cell (it is easier to do it just after the item, so we don't have to
        ' find the item in the table).
        Dim item As IPortalItem
        ' Headings are only created or deleted when bHeadings is True; with False any existing
        ' heading is left untouched.
        If bHeadings Then
            ' A vertical layout keeps the heading in the same section, to the left of the field; a
            ' horizontal one puts it in the heading section above the field's column.
            item = PortalItemHelper.GetSubItem(CType(IIf(vertical, section, heading), IPortalItem), field & "_heading", add And bHeadings, "Standard.PortalGridHeading", Nothing)

            If add And bHeadings Then
                ' Put with the colums.
                ' Put into a column and set up size
                Dim oldIndex As Object = item.ItemSettings.GetIntSetting("Column", -1)
                ' Only entries up to and including col are padded with defaultHeadingWidth; the
                ' check is on defaultWidth, so callers that pass no width for the field record no
                ' heading width either.
                If Not defaultWidth Is Nothing Then
                    While newwidths.Count <= col
                        newwidths.Add(defaultHeadingWidth)
                    End While

                    ' Example: a heading that used to be in column 5, where oldwidths(5) is "200",
                    ' now placed in column 3 sets newwidths(3) to "200", so a resized column keeps
                    ' its width.
                    If (oldIndex >= 0) AndAlso (oldIndex < oldwidths.Length) Then
                        newwidths(col) = oldwidths(oldIndex)
                    End If
                End If

                ' If the headers column is empty, fill it with the field's name.
                If item.Value("Message") = "" Then item.Value("Message") = PortalHelper.ConvertFromCamelCase(field)
                ' headingRow shifts the headings down, which AutoCreateFields uses to leave row 0
                ' of the header free for the page list.
                item.Value("Row") = CStr(row + headingRow)
                item.Value("Column") = col
                item.Value("Title") = field & " Hdg"
                ' The heading's surround style comes from the pane item's HeadingSurroundStyle and
                ' its theme flavour from the layout name, so a restyled pane restyles every
                ' heading.
                item.Value("PaneSurroundStyle") = m_paneItem.Value("HeadingSurroundStyle")
                item.Value("PaneThemeFlavour") = layout.ToString()

                ' Horizontal headings carry the field name and the "sort" data type, so clicking
                ' one sends the sort command that Item_Command reads through DataField.
                If Not vertical Then
                    item.Value("DataField") = field
                    item.Value("DataType") = "sort"
                End If

                ' In a vertical layout the heading takes a column of its own, so the field goes to
                ' its right.
                If vertical Then col = col + 1
            ElseIf (Not item Is Nothing) Then
                ' Removing a field removes its heading too.
                item.Delete()
            End If
        End If

        ' Do the item.
        item = PortalItemHelper.GetSubItem(section, field, add, classname, aspFilename)

        ' When adding, the item keeps its row and column in sync with the current pass; existing
        ' titles and theme flavours are kept.
        If add Then
            ' An existing Column setting marks a field that was placed before; its data type and
            ' format are then left as they are.
            Dim oldIndex As Object = item.ItemSettings.GetIntSetting("Column", -1)
            If Not defaultWidth Is Nothing Then
                ' Pads newwidths with defaultWidth up to col, so skipped columns get the default
                ' rather than leaving the list short.
                While newwidths.Count <= col
                    newwidths.Add(defaultWidth)
                End While

                If (oldIndex >= 0) AndAlso (oldIndex < oldwidths.Length) Then
                    newwidths(col) = oldwidths(oldIndex)
                End If
            End If

            ' DataField is always rewritten, because the item name and the bound field must match
            ' for GetDataFieldListFromBody to find it later.
            item.Value("DataField") = field
            ' Only new items get a data type and format; reruns keep what a user chose.
            If oldIndex < 0 Then
                If dataType Is Nothing Then
                    ' With no explicit type, one is suggested from the type text parsed out of the
                    ' field name.
                    dataType = PortalFieldPane.SuggestDataType(dataField)
                End If

                item.Value("DataType") = dataType
                ' The format is looked up from the item's own "SuggestedFormat-" setting for that
                ' type, e.g. "SuggestedFormat-date" for "date".
                item.Value("DataFormat") = item.Value("SuggestedFormat-" & dataType)
            End If
            ' Row is stored as text while Column is assigned as an Integer.
            item.Value("Row") = CStr(row)
            item.Value("Column") = col
            If item.Value("Title") = "" Then item.Value("Title") = PortalHelper.ConvertFromCamelCase(field)
            If item.Value("PaneThemeFlavour") = "" Then item.Value("PaneThemeFlavour") = layout.ToString()

            ' Only an added field advances the ByRef position, so absent buttons take no column.
            col = col + colIncrement
            row = row + rowIncrement
        ElseIf (Not item Is Nothing) Then
            ' A field that is not wanted is deleted and Nothing is returned, which
            ' SetFieldHPosition then ignores.
            item.Delete()
            item = Nothing
        End If

        Return item
    End Function

    ''' <summary>
    ''' Deletes a sub item only when its DataType matches, so a user's own item that happens to
    ''' share the name but not the type is kept.
    ''' </summary>
    Protected Shared Sub CleanupOldField(ByVal parentitem As IPortalItem, ByVal name As String, ByVal datatype As String)
        Dim subitem As IPortalItem = PortalItemHelper.GetSubItem(parentitem, name, False, Nothing, Nothing)

        If Not subitem Is Nothing Then
            If subitem.Value("DataType") = datatype Then subitem.Delete()
        End If
    End Sub

    ''' <summary>
    ''' A negative column or colspan leaves that setting unchanged; e.g. column -1 with colspan 2
    ''' only widens the item.
    ''' </summary>
    Protected Shared Sub SetFieldHPosition(ByVal item As IPortalItem, ByVal column As Integer, ByVal colspan As Integer)
        If Not item Is Nothing Then
            If column >= 0 Then
                item.Value("Column") = CStr(column)
            End If

            If colspan >= 0 Then
                item.Value("ColSpan") = CStr(colspan)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends, in row then column order, the DataField of each active body item that is non-empty
    ''' and does not start with "#"; names starting with "#" are the generated buttons.
    ''' </summary>
    Public Shared Sub GetDataFieldListFromBody(ByVal fieldList As ArrayList, ByVal gridItem As IPortalItem)
        Dim sectionItem As IPortalItem = PortalItemHelper.GetSubItem(gridItem, "Body", False, Nothing, Nothing)
        If Not sectionItem Is Nothing Then
            ' Only active children count, so items in other states are not reported as existing
            ' fields.
            Dim deepItems As ArrayList = sectionItem.Children(PortalItemState.Active)
            Dim sorter As New PortalLayoutPane.sortByRowColumn
            deepItems.Sort(sorter)
            For Each item As IPortalItem In deepItems
                Dim field As String = item.Value("DataField")

                If (field <> "") AndAlso (field.Chars(0) <> "#") Then
                    fieldList.Add(field)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' NotSet marks a pane whose layout was never chosen; OnLoad opens the wizard for it and a
    ''' wizard cancel turns it into Default.
    ''' </summary>
    Public Enum LayoutTypes
        NotSet = 0
        [Default] = 1
        Horizontal = 2
        Vertical = 3
    End Enum

    ''' <summary>
    ''' Only "vertical", in any case, reads back as Vertical; every other value, including "NotSet"
    ''' and "Default", reads as Horizontal.
    ''' </summary>
    Public Shared Property LayoutFormat(ByVal item As IPortalItem) As LayoutTypes
        Get
            Dim val As String = item.Value("LayoutFormat").ToLower
            If val = "vertical" Then
                Return LayoutTypes.Vertical
            Else
                Return LayoutTypes.Horizontal
            End If
        End Get
        Set(ByVal value As LayoutTypes)
            ' Writes the enum name, e.g. "Vertical", which the getter recognises because it
            ' lowercases before comparing.
            item.Value("LayoutFormat") = value.ToString()
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the generated items of a grid from its settings in order: header page list and add
    ''' button, left buttons, the listed fields, removal of fields no longer listed, right buttons,
    ''' then footer paging and add. Columns are allocated left to right as it goes, and the
    ''' collected widths replace the pane's column widths at the end. With every default on in a
    ''' horizontal layout, select takes column 0, edit and save column 1, cancel 2, delete 3, and
    ''' the fields start at column 4.
    ''' </summary>
    Public Shared Sub AutoCreateFields(ByVal m_paneItem As IPortalItem)
        ' get who to add...
        Dim layout As LayoutTypes = LayoutFormat(m_paneItem)

        ' The fields that already exist in the body and the fields that are wanted.
        Dim bodyFieldList As ArrayList = New ArrayList
        ' Parallel lists filled from the "Fields" setting: the field names and their data types at
        ' the same index.
        Dim fields As New List(Of String)
        Dim dataTypes As New List(Of String)
        PortalData.DataCollection.ParseSettingTypesList(m_paneItem.Value("Fields"), fields, dataTypes)

        ' Keep the old widths, and make an ArrayList to hold the widths for the columns as we build the body.
        Dim oldWidths() As String = PortalLayoutPane.ColWidths(m_paneItem)
        ' Widths are collected per column as items are placed and written back as the new column
        ' widths at the end.
        Dim bodyWidths As New ArrayList

        ' The fields already in the body, captured before any change so that those dropped from
        ' the settings can be deleted later.
        GetDataFieldListFromBody(bodyFieldList, m_paneItem)

        Dim vertical As Boolean = layout = LayoutTypes.Vertical

        ' Begin with the top left.
        Dim headFieldEditLeft, headFieldPagesHead, headFieldAddHead, headFieldEditRight As IPortalItem
        Dim footFieldPagesFoot, footFieldAddFoot As IPortalItem
        ' Every option falls back to a default when unset: headings, left edit and delete, footer
        ' paging and footer add are on; right-hand buttons, header paging and header add are off.
        Dim bShowHeadings As Boolean = CBool(PortalHelper.SafeCBool(m_paneItem.Value("Headings"), True))
        Dim editLeft As Boolean = CBool(PortalHelper.SafeCBool(m_paneItem.Value("EditLeft"), True))
        Dim editRight As Boolean = CBool(PortalHelper.SafeCBool(m_paneItem.Value("EditRight"), False))
        ' Row select buttons default to on only for horizontal layouts.
        Dim selectLeft As Boolean = CBool(PortalHelper.SafeCBool(m_paneItem.Value("SelectLeft"), Not vertical))
        Dim selectRight As Boolean = CBool(PortalHelper.SafeCBool(m_paneItem.Value("SelectRight"), False))
        Dim deleteLeft As Boolean = CBool(PortalHelper.SafeCBool(m_paneItem.Value("DeleteLeft"), True))
        Dim deleteRight As Boolean = CBool(PortalHelper.SafeCBool(m_paneItem.Value("DeleteRight"), False))
        Dim showHeadPageReferences As Boolean = CBool(PortalHelper.SafeCBool(m_paneItem.Value("NextPrevPageHeader"), False))
        Dim showFootPageReferences As Boolean = CBool(PortalHelper.SafeCBool(m_paneItem.Value("NextPrevPageFooter"), True))
        Dim bAddHead As Boolean = CBool(PortalHelper.SafeCBool(m_paneItem.Value("AddHeader"), False))
        Dim bAddFoot As Boolean = CBool(PortalHelper.SafeCBool(m_paneItem.Value("AddFooter"), True))
        Dim headingContainerClass As String = "Standard.PortalGridSection"
        Dim fieldContainerClass As String = "Standard.PortalGridField"
        Dim fieldSingleClass As String = "Standard.PortalGridButton"
        Dim fieldMultiClass As String = "Standard.PortalGridPageButtons"

        ' Get the header/footer/body
        Dim body As IPortalItem = PortalItemHelper.GetSubItem(m_paneItem, "Body", True, headingContainerClass, Nothing)
        ' Header and footer sections are created if missing, so the generated buttons always have
        ' a parent.
        Dim bodyHeader As IPortalItem = PortalItemHelper.GetSubItem(m_paneItem, "Header", True, headingContainerClass, Nothing)
        Dim bodyFooter As IPortalItem = PortalItemHelper.GetSubItem(m_paneItem, "Footer", True, headingContainerClass, Nothing)

        ' Delete any old fields for this thing..

        CleanupOldField(bodyHeader, "#FirstPageH", "firstpage")
        ' Separate first, previous, next and last page buttons are removed from the header when
        ' they still have their generated types; the single page list replaces them.
        CleanupOldField(bodyHeader, "#PrevPageH", "prevpage")
        CleanupOldField(bodyHeader, "#NextPageH", "nextpage")
        CleanupOldField(bodyHeader, "#LastPageH", "lastpage")

        ' In a horizontal layout with headings and header paging, headings go in row 1 so the page
        ' list can keep row 0.
        Dim colHeadGroupPages As Integer = CInt(IIf(showHeadPageReferences And bShowHeadings And Not vertical, 1, 0))
        ' Header buttons are passed literal positions, so nothing advances; their columns and
        ' spans are set afterwards with SetFieldHPosition.
        headFieldPagesHead = AutoCreateRemovefield(m_paneItem, bodyHeader, 0, 0, 0, 0, "#PagesH", showHeadPageReferences, Nothing, False, 0, layout, fieldMultiClass, Nothing, "pagelist", Nothing, Nothing, oldWidths, bodyWidths)
        headFieldAddHead = AutoCreateRemovefield(m_paneItem, bodyHeader, 0, 0, 0, 0, "#AddH", bAddHead, Nothing, False, 0, layout, fieldSingleClass, Nothing, "add", Nothing, Nothing, oldWidths, bodyWidths)

        ' Doing the Body

        ' Set up the stuff for all the fields.
        Dim posX, posY As Integer

        ' posX is the running column of the body and advances with each added item.
        posX = 0
        posY = 0

        ' Do the select field in the body, maybe do the edit field in the body.
        ' We don't do the check for addLeftHandFields==false here, it is assumed that if you really want delete/edit on
        ' the left then you want the edit (in the body) and the  header add button (which will only be added if
        ' there is not already one somewhere in the header or footer).
        Dim widthAdjust As String = "25"
        If editLeft OrElse bAddHead OrElse bAddFoot Then widthAdjust = "25"
        ' Each left button advances posX only if it is added; edit has no increment because it
        ' shares the column that save uses.
        AutoCreateRemovefield(m_paneItem, body, posX, 0, 1, 0, "#SelectLeft", selectLeft, bodyHeader, False, 0, layout, fieldSingleClass, Nothing, "select", widthAdjust, Nothing, oldWidths, bodyWidths)
        headFieldEditLeft = AutoCreateRemovefield(m_paneItem, body, posX, 0, 0, 0, "#EditLeft", editLeft, bodyHeader, False, 0, layout, fieldSingleClass, Nothing, "edit", widthAdjust, Nothing, oldWidths, bodyWidths)
        AutoCreateRemovefield(m_paneItem, body, posX, 0, 1, 0, "#SaveLeft", editLeft OrElse bAddHead OrElse bAddFoot, bodyHeader, False, 0, layout, fieldSingleClass, Nothing, "save", widthAdjust, Nothing, oldWidths, bodyWidths)
        AutoCreateRemovefield(m_paneItem, body, posX, 0, 1, 0, "#CancelLeft", editLeft OrElse bAddHead OrElse bAddFoot, bodyHeader, False, 0, layout, fieldSingleClass, Nothing, "cancel", widthAdjust, Nothing, oldWidths, bodyWidths)
        ' With every left button present, select, edit/save, cancel and delete leave posX at 4.
        AutoCreateRemovefield(m_paneItem, body, posX, 0, 1, 0, "#DeleteLeft", deleteLeft, bodyHeader, False, 0, layout, fieldSingleClass, Nothing, "delete", widthAdjust, Nothing, oldWidths, bodyWidths)
        ' Columns before this index belong to the left-hand buttons and the field columns start
        ' here.
        Dim startOfFields As Integer = posX

        Dim yCount As Integer = 1
        Dim fieldname As String

        Dim bFieldFound As Boolean = False

        ' Do each of the fields listed in the list.
        Dim i As Integer
        ' Each field is passed as "name:type" so AutoCreateRemovefield can split off the data
        ' type.
        For i = 0 To fields.Count - 1
            fieldname = fields(i) & ":" & dataTypes(i)
            ' A vertical layout puts each field on its own row, starting back at the first field
            ' column, with the heading to its left.
            If vertical Then posX = startOfFields
            ' Fields default to 150 wide in horizontal layouts and to 100% in vertical ones, where
            ' one column holds every field value.
            AutoCreateRemovefield(m_paneItem, body, posX, posY, 1, CInt(IIf(vertical, 1, 0)), fieldname, True, bodyHeader, bShowHeadings, colHeadGroupPages, layout, fieldContainerClass, Nothing, Nothing, CStr(IIf(vertical, "100%", "150")), "150", oldWidths, bodyWidths)
            If posX > yCount Then yCount = posX
        Next

        ' Remove the fields of the body that are no longer wanted.
        For Each fieldname In bodyFieldList
            ' Names from the body have no type suffix, so they compare directly with the parsed
            ' field names.
            bFieldFound = fields.Contains(fieldname)
            If Not bFieldFound Then
                AutoCreateRemovefield(m_paneItem, body, posX, posY, 1, CInt(IIf(vertical, 1, 0)), fieldname, False, bodyHeader, bShowHeadings, colHeadGroupPages, layout, fieldContainerClass, Nothing, Nothing, Nothing, Nothing, oldWidths, bodyWidths)
            End If
        Next

        ' Number of columns the fields took; for a horizontal layout of 3 fields after 4 button
        ' columns it is 3.
        Dim diffFieldCounts As Integer = posX - startOfFields

        Dim widthAdjust2 As String = "25"
        If editRight Then widthAdjust2 = "25"
        ' The right-hand buttons follow the same column rules as the left ones, starting after the
        ' fields.
        AutoCreateRemovefield(m_paneItem, body, posX, 0, 1, 0, "#SelectRight", selectRight, bodyHeader, False, 0, layout, fieldSingleClass, Nothing, "select", widthAdjust2, Nothing, oldWidths, bodyWidths)
        headFieldEditRight = AutoCreateRemovefield(m_paneItem, body, posX, 0, 0, 0, "#EditRight", editRight, bodyHeader, False, 0, layout, fieldSingleClass, Nothing, "edit", widthAdjust2, Nothing, oldWidths, bodyWidths)
        AutoCreateRemovefield(m_paneItem, body, posX, 0, 1, 0, "#SaveRight", editRight, bodyHeader, False, 0, layout, fieldSingleClass, Nothing, "save", widthAdjust2, Nothing, oldWidths, bodyWidths)
        AutoCreateRemovefield(m_paneItem, body, posX, 0, 1, 0, "#CancelRight", editRight, bodyHeader, False, 0, layout, fieldSingleClass, Nothing, "cancel", widthAdjust2, Nothing, oldWidths, bodyWidths)
        AutoCreateRemovefield(m_paneItem, body, posX, 0, 1, 0, "#DeleteRight", deleteRight, bodyHeader, False, 0, layout, fieldSingleClass, Nothing, "delete", widthAdjust2, Nothing, oldWidths, bodyWidths)

        If posX > yCount Then yCount = posX

        ' ------------------------
        ' Now do the footer.
        ' ------------------------

        CleanupOldField(bodyFooter, "#FirstPageF", "firstpage")
        CleanupOldField(bodyFooter, "#PrevPageF", "prevpage")
        CleanupOldField(bodyFooter, "#NextPageF", "nextpage")
        CleanupOldField(bodyFooter, "#LastPageF", "lastpage")

        ' Footer paging and add use literal positions like the header ones and are placed after
        ' all columns are known.
        footFieldPagesFoot = AutoCreateRemovefield(m_paneItem, bodyFooter, 0, 0, 0, 0, "#PagesF", showFootPageReferences, Nothing, False, 0, layout, fieldMultiClass, Nothing, "pagelist", Nothing, Nothing, oldWidths, bodyWidths)
        footFieldAddFoot = AutoCreateRemovefield(m_paneItem, bodyFooter, 0, 0, 0, 0, "#AddF", bAddFoot, Nothing, False, 0, layout, fieldSingleClass, Nothing, "add", Nothing, Nothing, oldWidths, bodyWidths)

        ' Now sort out the left and rights, and the fields:
        ' [SelectLeft][EditLeft][Paging Left][Add Left][Fields][Right Side Stuff]
        If (startOfFields > 0) Then
            ' It is a right - left, so we go back to the start and set for the add and paging..
            SetFieldHPosition(headFieldAddHead, 0, startOfFields)
            ' With left-hand buttons present, the add buttons sit at column 0 spanning those
            ' button columns; otherwise they start at the first field column and span the fields.
            SetFieldHPosition(footFieldAddFoot, 0, startOfFields)
        Else
            ' It is a left,...-right so we go to the right of the fields
            SetFieldHPosition(headFieldAddHead, startOfFields, diffFieldCounts)
            SetFieldHPosition(footFieldAddFoot, startOfFields, diffFieldCounts)
        End If
        ' Page lists always span the field columns, e.g. column 4 with span 3 for the layout
        ' traced above.
        SetFieldHPosition(headFieldPagesHead, startOfFields, diffFieldCounts)
        SetFieldHPosition(footFieldPagesFoot, startOfFields, diffFieldCounts)

        ' Edit Left and Right
        SetFieldHPosition(headFieldEditLeft, -1, 2)

        ' Edit buttons span two columns, covering the save and cancel columns they share while a
        ' row is not being edited.
        SetFieldHPosition(headFieldEditRight, -1, 2)

        ' Now make sure we fill in the allocated space for the column

        If vertical AndAlso (bodyWidths.Count > startOfFields) AndAlso (bodyWidths(startOfFields) = "") Then bodyWidths(startOfFields) = "150"
        'Now set the column widths.
        PortalLayoutPane.ColWidths(m_paneItem) = CType(bodyWidths.ToArray(GetType(String)), String())
    End Sub

    ''' <summary>
    ''' Raised twice by the save command, first for validation and then for the update; handlers are
    ''' the row controls registered in ItemDataBound.
    ''' </summary>
    Public Event ItemSaveRequest As ItemSaveRequestEventHandler


    ''' <summary>
    ''' Every handler is also kept in saveHandlers, because ClearItemSaveRequestHandlers must detach
    ''' exactly the ones added.
    ''' </summary>
    Protected Sub AddItemSaveRequestHandler(ByVal handler As ItemSaveRequestEventHandler)
        saveHandlers.Add(handler)
        AddHandler ItemSaveRequest, handler
    End Sub

    ''' <summary>
    ''' Called before each rebuild so controls from a previous build no longer take part in a save.
    ''' </summary>
    Protected Sub ClearItemSaveRequestHandlers()
        Dim handler As ItemSaveRequestEventHandler
        For Each handler In saveHandlers
            RemoveHandler ItemSaveRequest, handler
        Next
        saveHandlers.Clear()
    End Sub

    ''' <summary>
    ''' Mirror of the handlers attached to ItemSaveRequest; it exists only so they can be removed
    ''' again.
    ''' </summary>
    Protected saveHandlers As ArrayList = New ArrayList
    Public Delegate Sub ItemSaveRequestEventHandler(ByVal sender As Object, ByVal e As IDataPane.SaveRequestArgs)

    ''' <summary>
    ''' Overridable so a subclass can supply its context another way; Dispose clears it through this
    ''' property.
    ''' </summary>
    Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

#Region " Admin Fields "

    ''' <summary>
    ''' Builds the admin fields for this grid only when the pane item is adminable; otherwise the
    ''' list is empty.
    ''' </summary>
    Public Overridable ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As ArrayList Implements IPortalAdminableControlWithButtons.GetAdminFieldList
        Get
            Dim content As New ArrayList
            If PaneContext.Item.IsAdminable() Then
                m_xmlRendererHelper.AddToAdminFieldList(content, context)

                ' Note that the check below reads the stored ShowHeader setting, so header repeat
                ' and page break fields appear only once that setting has been saved on.
                content.Add(New PortalFieldBoolean(context.Item, "ShowHeader", ViewHeaderShowListHeader, False, True, Nothing))

                If context.Item.ItemSettings.GetBooleanSetting("ShowHeader", False) Then
                    content.Add(New PortalFieldInteger(context.Item, "HeaderRepeatCount", ViewHeaderHeaderRepeatCount, 8, False, False))

                    ' Page break choices map to "", "always" and "notfirst", the values
                    ' CreateChildControls tests before each header group.
                    Dim FldPageBreaks As PortalFieldChoice = New PortalFieldChoice(context.Item, "HeaderPageBreaks", ViewHeaderHeaderPageBreaks, False, False)
                    FldPageBreaks.AddItem("(None)", "", False)
                    FldPageBreaks.AddItem("Before All", "always", False)
                    FldPageBreaks.AddItem("Before 2nd,3rd ...", "notfirst", False)
                    content.Add(FldPageBreaks)

                End If

                content.Add(New PortalFieldBoolean(context.Item, "ShowFooter", ViewFooterShowListFooter, False, False, Nothing))

                content.Add(New PortalFieldInteger(context.Item, "PageSize", ViewOptionsPageSize, 8, False, False))

                content.Add(New PortalFieldBoolean(context.Item, "AlwaysSelect", ViewOptionsEnsureSelectedRow, False, False, Nothing))

                content.Add(New PortalFieldBoolean(context.Item, "EditingAll", ViewOptionsEditingAll, False, False, Nothing))

                content.Add(New PortalFieldInteger(context.Item, "MaxItems", ViewOptionsMaxItems, 8, False, False))

                content.Add(New PortalFieldBoolean(context.Item, "Stretch", AppearanceOptionsStretch, False, False, Nothing))

                content.Add(New PortalFieldBoolean(context.Item, "DisableDeleteDuringEdit", ViewOptionsDisableDeleteDuringEdit, False, False, Nothing))

                ' The layout's own horizontal options are appended, followed by style choices
                ' whose names ItemDataBound and CreateChildControls look up.
                PortalLayoutPane.GetLayoutHorizontalAdminFieldList(content, context.Item, context)

                With context.Site.Styles
                    .CreateStyleChoice(content, context.Item, PortalStyleThemeComponent.Pane, "FieldSurroundStyle", FieldGroups.AppearanceStyleRowSurround, context)
                    .CreateStyleChoice(content, context.Item, PortalStyleThemeComponent.Layout, "LayoutTableClass", FieldGroups.AppearanceStyleLayout, context)

                    .CreateStyleChoice(content, context.Item, PortalStyleThemeComponent.Pane, "SelectedSurroundStyle", FieldGroups.AppearanceStyleSelectedRow, context)
                    .CreateStyleChoice(content, context.Item, PortalStyleThemeComponent.Pane, "AltFieldSurroundStyle", FieldGroups.AppearanceStyleAlternateRow, context)
                End With

                ' Each row click action contributes its own admin fields.
                m_clickRowAction.GetAdminFieldList(content, context, Nothing)
                m_clickSelectedRowAction.GetAdminFieldList(content, context, Nothing)
                m_clickEditRowAction.GetAdminFieldList(content, context, Nothing)
            End If

            Return content
        End Get
    End Property

    Public ReadOnly Property AdminButtons(ByVal context As PortalData.DataContext) As IList Implements IPortalAdminableControlWithButtons.AdminButtons
        Get
            Dim fields As ArrayList = New ArrayList

            ' The wizard button is only offered when the pane is not in normal show mode.
            If ShowMode <> ISubLayoutPane.ShowModeTypes.SHOW_NORMAL Then
                fields.Add(New PortalFieldActionButton(context.Item, "LayoutWizard", ViewAppearanceWizard, "Styles/Standard/Layout/Icons/magic-wand.gif", AddressOf OnLayoutWizard))
            End If

            Return fields
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Opening the wizard assumes OnLoad created it, which only happens for adminable items.
    ''' </summary>
    Protected Overridable Sub OnLayoutWizard(ByVal sender As Object, ByVal e As PortalActionButtonClickEventArgs)
        m_layoutWizard.WizardVisible = True
    End Sub

#Region " Wizard Code "

    ''' <summary>
    ''' Adds the three wizard pages in order, each bound to the pane item and given a fixed ID so
    ''' postbacks find the same page controls.
    ''' </summary>
    Private Sub LayoutWizardAddPages(ByVal sender As Object, ByVal args As PortalWizard.AddPagesEventArgs) Handles m_layoutWizard.AddPages
        m_layoutWizard.Title = "Grid Layout Wizard"

        Dim page As PortalWizard.IWizardPageUI
        page = CType(args.FormsPage.LoadControl("Wizards/PortalGridViewLayoutWizardLayoutPage.ascx"), PortalWizard.IWizardPageUI)
        page.WizardPage.PaneItem = PaneContext.Item
        CType(page, Control).ID = "PG1"

        m_layoutWizard.AddPage(page.WizardPage)

        page = CType(args.FormsPage.LoadControl("Wizards/PortalGridViewLayoutWizardFieldsPage.ascx"), PortalWizard.IWizardPageUI)
        page.WizardPage.PaneItem = PaneContext.Item
        CType(page, Control).ID = "PG2"

        m_layoutWizard.AddPage(page.WizardPage)

        page = CType(args.FormsPage.LoadControl("Wizards/PortalGridViewLayoutWizardOptionsPage.ascx"), PortalWizard.IWizardPageUI)
        page.WizardPage.PaneItem = PaneContext.Item
        CType(page, Control).ID = "PG3"

        m_layoutWizard.AddPage(page.WizardPage)
    End Sub

    ' ---
    ' --- Handle the cancel -- if the layout was never set then revert back to the
    ' --- standard view type.
    ' ---
    Private Sub LayoutWizardCancel(ByVal sender As Object, ByVal args As EventArgs) Handles m_layoutWizard.Cancel
        ' Without this a pane still marked "NotSet" would reopen the wizard on every load, because
        ' OnLoad shows it for that value.
        If PaneContext.Item.Value("LayoutFormat") = "NotSet" Then
            PaneContext.Item.Value("LayoutFormat") = LayoutTypes.Default.ToString()
            PaneContext.Item.Save()
        End If
    End Sub

    ''' <summary>
    ''' Saves the pane item and its sub items, then rebuilds so the new layout shows at once.
    ''' </summary>
    Private Sub LayoutWizardFinish(ByVal sender As Object, ByVal args As EventArgs) Handles m_layoutWizard.Finish
        PortalItemHelper.SaveRecursive(PaneContext.Item)
        DataBind()
    End Sub

#End Region

    ''' <summary>
    ''' This control reports no pending admin changes of its own.
    ''' </summary>
    Public Overridable Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
        Return False
    End Function

    ''' <summary>
    ''' Runs the base load first, then sets up the wizard and builds the grid; with no context
    ''' nothing is built.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        If PaneContext Is Nothing Then
            Exit Sub
        End If

        ' The wizard exists only for adminable panes and gets an ID unique to the item, so several
        ' grids on one page keep separate popups.
        If PaneContext.Item.IsAdminable() Then
            m_layoutWizard = New PortalWizard("GridView", PaneContext)
            m_layoutWizard.ID = "LayoutWizard_" & PaneContext.Item.ItemID
            PaneContext.Site.AddPopup(m_layoutWizard)

            ' A grid whose layout was never chosen opens the wizard straight away.
            If PaneContext.Item.Value("LayoutFormat") = "NotSet" Then
                m_layoutWizard.WizardVisible = True
            End If
        End If

        ' Rebuilds the children on every load so they reflect the current state and view state
        ' values.
        DataBind()
    End Sub

    ''' <summary>
    ''' Any section layout change rebuilds the whole grid, because header, body and footer share
    ''' columns.
    ''' </summary>
    Public Sub LayoutChanged(ByVal sender As Object, ByVal e As ILayoutPane.LayoutChangedEventArgs)
        DataBind()
    End Sub

    ''' <summary>
    ''' Builds a pane around a section item; when the sub pane is a layout pane it gets the body
    ''' item and the collections, and any layout pane's data bound, change and command events are
    ''' routed to this grid.
    ''' </summary>
    Protected Overridable Function BuildAreaContainer(ByVal containerItem As IPortalItem, ByVal items As ICollection, ByVal dataCollection As ICollection, ByVal showmode As ISubLayoutPane.ShowModeTypes) As PortalPane
        Dim pane As PortalPane = New PortalPane(Me, New PortalData.DataContext(PaneContext, containerItem, Nothing, Nothing), showmode, PortalFieldTypes.All)

        ' A fixed ID, so only one such container can sit under the same naming container.
        pane.ID = "C"

        If (TypeOf (pane.SubPane) Is PortalLayoutPane) Then
            Dim container As PortalLayoutPane = CType(pane.SubPane, PortalLayoutPane)
            container.ContainedItem = BodyItem
            container.ContainedCollection = items
            container.DataCollection = dataCollection
        End If

        If (TypeOf (pane.SubPane) Is ISubLayoutPane) Then
            Dim layout As ISubLayoutPane = CType(pane.SubPane, ISubLayoutPane)
            layout.ShowMode = showmode
        End If

        If (TypeOf (pane.SubPane) Is ILayoutPane) Then
            Dim layout As ILayoutPane = CType(pane.SubPane, ILayoutPane)

            AddHandler layout.LayoutRepeaterItemDataBound, AddressOf Me.ItemDataBound
            AddHandler layout.LayoutChanged, AddressOf Me.LayoutChanged
            AddHandler layout.Command, AddressOf Me.Item_Command
        End If

        Return pane
    End Function

    ''' <summary>
    ''' One destination for body rows: which items, which table and row to write into, and which
    ''' section item lays them out.
    ''' </summary>
    Protected Class GridArea
        Public Items As IList
        Public DestTable As System.Web.UI.HtmlControls.HtmlTable
        Public DestTableRow As System.Web.UI.HtmlControls.HtmlTableRow
        Public AreaPortalItem As IPortalItem

        Public Class GridAreaCollection
            Inherits System.Collections.CollectionBase

            Public Sub Add(ByVal value As GridArea)
                MyBase.List.Add(value)
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' Holds a collection and a separator setting name.
    ''' </summary>
    Protected Class TreeBuilder
        Private m_separatorSetting As String
        Private m_collection As IList

        Public Property Collection() As IList
            Get
                Return m_collection
            End Get
            Set(ByVal newCollection As IList)
                m_collection = newCollection
            End Set
        End Property

        Public Sub New(ByVal collection As IList, ByVal separatorSetting As String)
            Me.Collection = collection
            m_separatorSetting = separatorSetting
        End Sub

        Private Sub Init()
        End Sub

    End Class

    ''' <summary>
    ''' Returns a single area covering all items with the body section item; an override can return
    ''' several areas, each of which CreateChildControls builds in turn.
    ''' </summary>
    Protected Overridable Function BuildGridAreas(ByVal items As IList, ByVal destTable As System.Web.UI.HtmlControls.HtmlTable, ByVal destTableRow As System.Web.UI.HtmlControls.HtmlTableRow) As GridArea.GridAreaCollection
        Dim area As GridArea
        area = New GridArea
        area.AreaPortalItem = BodyItem
        area.DestTable = destTable
        area.DestTableRow = destTableRow
        area.Items = items

        Dim areas As GridArea.GridAreaCollection
        areas = New GridArea.GridAreaCollection
        areas.Add(area)
        Return areas
    End Function

    ''' <summary>
    ''' Overridable switch for the body section row; when False the body panes are still built but
    ''' not placed in a section cell.
    ''' </summary>
    Protected Overridable ReadOnly Property BodySectionRowVisible As Object
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Marks the children as not created so EnsureChildControls runs CreateChildControls again from
    ''' scratch, then lets PortalPane update this control.
    ''' </summary>
    Public Overrides Sub DataBind() Implements IPortalListView.DataBind
        ChildControlsCreated = False
        EnsureChildControls()

        PortalPane.Update(Me)
    End Sub

    ''' <summary>
    ''' Builds the whole grid for the current state: sorts a copy of the items, settles selection
    ''' and page start, then adds header and body rows per header group and the optional footer, and
    ''' finally syncs column spans and widths.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        MyBase.CreateChildControls()

        ' Nothing is built without a context or item; the control is then left without children.
        If Not PaneContext Is Nothing Then
            If PaneContext.Item Is Nothing Then
                Exit Sub
            End If
            ' items starts as the collection itself and is replaced by a sorted copy when a sort
            ' is active, so Collection keeps its order.
            Dim items As IList = Me.Collection
            Dim selectedItem As IPortalItem
            Dim sortBy As String = SortByField
            Dim sortByPolarity As Integer = SortByFieldPolarity

            ' If we are sorting by a field/polarity then sort here
            If Not (sortBy = "") And Not (sortByPolarity = 0) Then
                ' Sorting happens only when both a field and a non-zero polarity are set, the same
                ' test SortedCollection uses, so the pages and the paging commands see the same
                ' order.
                Dim sortedItems As New ArrayList(items)
                sortedItems.Sort(New PortalItemSorter(sortBy, sortByPolarity))
                items = sortedItems
            End If


            ' Get the highlighted item, and if it is nothing and an item should always be highlighted, then
            ' set the highlighted item to the first item and go fron there.
            selectedItem = HighlightedItem

            ' With AlwaysSelect an empty list clears the selection, a missing or stale selection
            ' is replaced by the first item on the current page, and a valid one moves the page to
            ' it.
            If AlwaysSelect AndAlso Not (items Is Nothing) Then
                If items.Count = 0 Then
                    ' Have to deselect.
                    selectedItem = Nothing
                    ' SelectItem also forwards a "select_nc" command, so listeners learn that
                    ' nothing is selected.
                    SelectItem(Nothing)
                ElseIf (selectedItem Is Nothing) OrElse (Not items.Contains(selectedItem)) Then
                    ' We need a new selection
                    EnsurePageIndexValid()
                    ' The page start is made valid first so the index lies inside the list; e.g. 5
                    ' items with start 10 and page size 10 clamp to 0, selecting the first item.
                    selectedItem = CType(items.Item(PageStartIndex), IPortalItem)
                    SelectItem(selectedItem)
                ElseIf Not (selectedItem Is Nothing) Then
                    ' Keeps the page on the selected item, e.g. the item at sorted index 23 with
                    ' page size 10 moves the page start to 20.
                    EnsureItemIsOnPage(selectedItem.ItemID)
                End If
            Else
                ' Without AlwaysSelect the page still follows an existing selection, otherwise the
                ' page start is only clamped.
                If Not (selectedItem Is Nothing) Then
                    EnsureItemIsOnPage(selectedItem.ItemID)
                Else
                    ' Clamping keeps the start inside the list after items were removed since the
                    ' last request.
                    EnsurePageIndexValid()
                End If
            End If

            ' Set up some destination fields
            Dim lpDestTable As PortalLayoutPane.HtmlTableWithColumnSizes
            ' Column sizing and the show mode are only used for adminable items, in detail mode
            ' and in the pane's show mode respectively; others always get normal mode.
            lpDestTable = PortalLayoutPane.CreateDestTable(PaneContext.Item, PaneContext.Item.IsAdminable And (ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL), CType(IIf(PaneContext.Item.IsAdminable, ShowMode, ISubLayoutPane.ShowModeTypes.SHOW_NORMAL), ISubLayoutPane.ShowModeTypes))

            ' Get the Table Class (which also defines colors for rows and controls), sets these as the listPane table object class so that
            ' the class in applied to all controls put in this thing.
            Dim tableClass As String = ""
            Dim styleRef As PortalStyles.PortalStyleReference = Nothing
            ' The layout table class comes from the themed style of the pane item, falling back to
            ' "layout_default" when no style or class is found.
            styleRef = PaneContext.Site.Styles.ThemedStyle(PaneContext.Item, PortalStyleThemeComponent.Layout, PaneContext.Item, PaneContext, "LayoutTableClass", True)

            If Not styleRef Is Nothing Then
                tableClass = styleRef.CSSClass
            End If
            If tableClass = "" Then tableClass = "layout_default"

            ' The same class is set on the table and on each section row, so row and control
            ' styling follow the table style.
            lpDestTable.Attributes.Add("class", tableClass)


            Dim currentRowHTMLRow As HtmlTableRow

            ' Make sure that the control save handlers are cleared so only the ones we create now are registered
            ClearItemSaveRequestHandlers()

            ' Dispose any old controls.
            PortalHelper.DisposeOfControls(Me)
            ' Old child controls were disposed and the save handler list emptied just before, so
            ' only controls built in this pass take part in a save.
            Controls.Add(lpDestTable)

            ' What is the current row (we are going through by rows and must finish off the header, then the footer then the body)
            currentRowHTMLRow = Nothing

            ' The number of records shown.
            Dim recordsShown As Integer = 0

            ' Deal with all of the page stuff.
            ' Is this row the start of a new page, then check to see if we have had the break to this page before.
            ' If we need to show some headers and footers then we will mark ShowPageHeader and ShowPageFooter as necessary to
            ' show the page header or footer (but not when we are in the thick of printing the page. These headers and footers will
            ' only be shown if at the moment there is no page start or page end. If the else (i.e. the current record is before .....
            ' or after ....) is not applicable because a new page is starting then we definitely do not show the page header or footer for the
            ' previous page.

            ' Work out the number of headers shown after each page. This is a comma separate list value.
            Dim headerShowCal() As String = PaneContext.Item.Value("HeaderRepeatCount").Split(CType(",", Char))

            ' The hcrPerPage value says how many records to show at the start of every page, including after each page break.
            ' The hcrPerOther value says how many to show at the start of subsequent pages.
            Dim hcrPerPage As Integer = PortalHelper.SafeCInt(headerShowCal(0), 0)
            ' The first value of HeaderRepeatCount is the size of the first group and the second,
            ' or the first again if there is no second, the size of later groups; unset or
            ' non-numeric parts fall back to 0 as passed to SafeCInt.
            Dim hcrPerOther As Integer = PortalHelper.SafeCInt(headerShowCal(CInt(IIf(headerShowCal.Length > 1, 1, 0))), 0)

            ' This value holds the number of records left to show. If this is updated by the
            ' Header (i.e. because something was hidden so needs to be re-shown) then this value needs to have the
            ' number shown subtracted from it.
            ' The number shown should be restricted so that it is less than or equal to the remainder on this page.
            Dim recordShowLimit As Integer = 0

            ' How many do we pass at a time, including heading rows. This will be 0 for default.
            Dim numRecordsPerPage As Integer = PageSize

            ' Each header group has its own header and body; groupIndex numbers the groups and
            ' names their controls.
            Dim groupIndex As Integer
            Dim recordsNextGroup As Object
            Dim recordsPerGroup As Integer
            ' Group sizes and the show limit are only worked out for two or more items.
            If Not items Is Nothing AndAlso items.Count > 1 Then
                ' A page size of 0 means the whole list is one page.
                If numRecordsPerPage = 0 Then numRecordsPerPage = items.Count
                ' With no usable header count the whole list is one group.
                If hcrPerPage <= 0 Then
                    hcrPerPage = items.Count
                    hcrPerOther = 1
                ElseIf hcrPerOther <= 0 Then
                    ' "5," or "5,x": the later groups take the first group's size, as for "5".
                    hcrPerOther = hcrPerPage
                End If

                ' Last offset, counted from the page start, that a group may start at; it is
                ' limited to the page.
                recordShowLimit = items.Count - 1 - PageStartIndex

                ' Example: 23 items, page size 10, page start 10 gives min(12, 9) = 9.
                If numRecordsPerPage > 0 And recordShowLimit > numRecordsPerPage - 1 Then
                    recordShowLimit = numRecordsPerPage - 1
                End If
            Else
                ' With one item or none a single group is built.
                hcrPerPage = 1
                hcrPerOther = 1
                recordShowLimit = 0

            End If

            ' Builds one header and body per group until the next group would start past the page.
            ' Example: 23 items, page size 10, start 10, HeaderRepeatCount "4,3": groups start at
            ' offsets 0, 4 and 7 with 4, 3 and 3 records, covering items 10 to 19, and the loop
            ' ends when recordsShown reaches 10.
            Do
                ' --- Which group of records (and so which header) does this start?
                groupIndex = CInt(IIf((recordsShown >= hcrPerPage), 1 + (recordsShown - hcrPerPage) / hcrPerOther, 0))
                ' The first group uses the first count and every later group the second; since
                ' recordsShown grows by whole groups, the division for groupIndex always comes out
                ' exact.
                recordsNextGroup = IIf(groupIndex = 0, hcrPerPage, hcrPerOther)

                ' The last group is cut to what is left of the page, e.g. a group size of 4 with 2
                ' records left shows 2.
                recordsPerGroup = Math.Min(recordsNextGroup, numRecordsPerPage - recordsShown)
                ' Header rows are only built when ShowHeader is set, once per group so headings
                ' repeat through long pages.
                If PaneContext.Item.ItemSettings.GetBooleanSetting("ShowHeader", False) Then
                    Dim addBreak As Boolean = False
                    Dim nvpHPB As String = PaneContext.Item.Value("HeaderPageBreaks")
                    ' "always" breaks before every header, "notfirst" before every header except
                    ' the first group's.
                    If nvpHPB = "always" Then
                        addBreak = True
                    ElseIf nvpHPB = "notfirst" Then
                        addBreak = (groupIndex > 0)
                    End If

                    ' The break is an empty row of its own carrying the page-break-before style.
                    If addBreak Then
                        currentRowHTMLRow = New HtmlTableRow
                        currentRowHTMLRow.Style.Add("page-break-before", "always")
                        lpDestTable.Rows.Add(currentRowHTMLRow)
                    End If

                    ' The row that holds the header section cell; the header layout also writes
                    ' its own rows into the table.
                    currentRowHTMLRow = New HtmlTableRow
                    currentRowHTMLRow.Attributes.Add("class", tableClass)
                    lpDestTable.Rows.Add(currentRowHTMLRow)

                    ' Create header row area.
                    m_sectionCellHeader = New HtmlTableCellNoViewstate
                    ' Section cells are rebuilt on every request, so their view state is not kept.
                    m_sectionCellHeader.EnableViewState = False
                    ' Group number in the IDs keeps control IDs unique across repeated headers.
                    m_sectionCellHeader.ID = "SCH" & groupIndex
                    currentRowHTMLRow.Cells.Add(m_sectionCellHeader)

                    ' This row is only visible to an admin in detail mode and only for the first
                    ' group, where the header section can be edited.
                    currentRowHTMLRow.Visible = ((PaneContext.Item.IsAdminable) AndAlso (ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL) AndAlso _
                        (recordsShown = 0))

                    ' The header pane is always created in detail mode; the show mode actually
                    ' used is set on the layout.
                    Dim areaCtrl As PortalPane = New PortalPane(Me, _
                        New PortalData.DataContext(PaneContext, HeaderItem, Nothing, Nothing), ISubLayoutPane.ShowModeTypes.SHOW_DETAIL, PortalFieldTypes.All)
                    areaCtrl.ID = "h" & groupIndex

                    If (TypeOf (areaCtrl.SubPane) Is PortalLayoutPane) Then
                        ' Row count before the header writes its rows into the table.
                        Dim rowsAlready As Integer = lpDestTable.Rows.Count

                        ' Widths come from the pane item and sub panes are hidden, so header, body
                        ' and footer columns line up.
                        m_headerLayout = CType(areaCtrl.SubPane, PortalLayoutPane)
                        m_headerLayout.GetColWidthsFrom = PaneContext.Item
                        m_headerLayout.HideSubPanes = True
                        AddHandler m_headerLayout.LayoutChanged, AddressOf Me.LayoutChanged
                        AddHandler m_headerLayout.Command, AddressOf Me.Item_Command
                        AddHandler m_headerLayout.LayoutRepeaterItemDataBound, AddressOf Me.ItemDataBound

                        ' In-table mode makes the layout add its rows to the grid's table instead
                        ' of building a table of its own.
                        m_headerLayout.TableMode = PortalLayoutPane.TableModeTypes.TableModeInTable
                        ' Only the first group's header gets the grid's show mode; repeated
                        ' headers are always normal.
                        m_headerLayout.ShowMode = CType(IIf(recordsShown = 0, ShowMode, ISubLayoutPane.ShowModeTypes.SHOW_NORMAL), ISubLayoutPane.ShowModeTypes)
                        m_headerLayout.DestTable = lpDestTable
                        m_headerLayout.DestTableRow = currentRowHTMLRow

                        PrepareSubPane(HeaderItem, m_headerLayout)

                        ' The last argument is True unless an admin in detail mode is viewing the
                        ' first group.
                        m_headerLayout.CreateChildControlsIntoTable(lpDestTable, currentRowHTMLRow, _
                            Not PaneContext.Item.IsAdminable() Or Not (ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL) Or (recordsShown > 0))
                    End If

                    ' Add the header (whether it is visible or not).
                    m_sectionCellHeader.Controls.Add(areaCtrl)
                End If

                ' Create the body area.
                If CBool(BodySectionRowVisible) Then
                    ' Body section row for this group, visible only to an admin in detail mode on
                    ' the first group.
                    currentRowHTMLRow = New HtmlTableRow
                    currentRowHTMLRow.Attributes.Add("class", tableClass)
                    lpDestTable.Rows.Add(currentRowHTMLRow)

                    ' Create body row area.

                    m_sectionCellBody = New HtmlTableCellNoViewstate()
                    m_sectionCellBody.EnableViewState = False
                    m_sectionCellBody.ID = "SCB" & groupIndex
                    currentRowHTMLRow.Cells.Add(m_sectionCellBody)

                    currentRowHTMLRow.Visible = ((PaneContext.Item.IsAdminable) AndAlso (ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL) AndAlso _
                       (recordsShown = 0))
                End If

                ' The body pane is created for every group, even when BodySectionRowVisible keeps
                ' it out of a section cell.
                Dim areaCtrl2 As PortalPane = New PortalPane(Me, _
                    New PortalData.DataContext(PaneContext, BodyItem, Nothing, Nothing), ISubLayoutPane.ShowModeTypes.SHOW_DETAIL, PortalFieldTypes.All)
                areaCtrl2.ID = "b" & groupIndex

                ' Unlike the header, the hook runs before the type check, so it also sees body
                ' panes that are not layout panes.
                PrepareSubPane(BodyItem, areaCtrl2.SubPane)

                ' Handlers are added to each group's body layout; m_bodyLayout ends up as the last
                ' group's.
                If (TypeOf (areaCtrl2.SubPane) Is PortalLayoutPane) Then
                    m_bodyLayout = CType(areaCtrl2.SubPane, PortalLayoutPane)
                    m_bodyLayout.GetColWidthsFrom = PaneContext.Item
                    m_bodyLayout.HideSubPanes = True
                    AddHandler m_bodyLayout.Command, AddressOf Me.Item_Command
                    AddHandler m_bodyLayout.LayoutRepeaterItemDataBound, AddressOf Me.ItemDataBound
                    AddHandler m_bodyLayout.LayoutChanged, AddressOf Me.LayoutChanged

                    ' Finally add the body and we can go ahead a bit.
                    If CBool(BodySectionRowVisible) Then
                        ' Requires BodySectionRowVisible to be True, since m_sectionCellBody is
                        ' only created then.
                        m_sectionCellBody.Controls.Add(areaCtrl2)
                    End If

                    Dim areaCnt As Integer = 0
                    Dim areas As GridArea.GridAreaCollection

                    ' When BodySectionRowVisible is False, currentRowHTMLRow is still the header
                    ' row of this group, or Nothing.
                    areas = BuildGridAreas(items, lpDestTable, currentRowHTMLRow)

                    For Each area As GridArea In areas

                        ' The same body layout is reconfigured for each area, so each area's rows
                        ' are written before the next area changes the destination.
                        m_bodyLayout.TableMode = PortalLayoutPane.TableModeTypes.TableModeInTable
                        m_bodyLayout.ShowMode = CType(IIf(recordsShown = 0, ShowMode, ISubLayoutPane.ShowModeTypes.SHOW_NORMAL), ISubLayoutPane.ShowModeTypes)
                        m_bodyLayout.DestTable = area.DestTable
                        m_bodyLayout.DestTableRow = area.DestTableRow
                        m_bodyLayout.DataCollection = area.Items
                        ' The body shows only this group's records, e.g. 3 records starting at
                        ' offset 14 of the sorted list.
                        m_bodyLayout.PageSize = recordsPerGroup
                        ' Offsets are counted from the page start, so in the 23-item example the
                        ' groups start at items 10, 14 and 17.
                        m_bodyLayout.PageStartIndex = PageStartIndex + recordsShown
                        ' Each area's return value replaces m_ctrlsInRows, so RenderToXML sees the
                        ' last area's rows.
                        m_ctrlsInRows = m_bodyLayout.CreateChildControlsIntoTable(area.DestTable, area.DestTableRow, _
                            Not PaneContext.Item.IsAdminable() Or Not (ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL) Or (recordsShown > 0))

                        areaCnt += 1
                    Next
                End If

                ' Update for the next set
                recordsShown += recordsNextGroup
            Loop While recordsShown <= recordShowLimit

            ' Add footer row.
            If PaneContext.Item.ItemSettings.GetBooleanSetting("ShowFooter", False) Then
                ' The footer is built once after all groups, with the same class and structure as
                ' a header row.
                currentRowHTMLRow = New HtmlTableRow
                currentRowHTMLRow.Attributes.Add("class", tableClass)
                lpDestTable.Rows.Add(currentRowHTMLRow)

                m_sectionCellFooter = New HtmlTableCellNoViewstate()
                m_sectionCellFooter.EnableViewState = False
                m_sectionCellFooter.ID = "SCF"
                currentRowHTMLRow.Cells.Add(m_sectionCellFooter)

                ' The footer section row is shown to an admin in detail mode, without the first
                ' group condition headers have.
                currentRowHTMLRow.Visible = ((PaneContext.Item.IsAdminable) AndAlso (ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL))

                ' Fixed ID "f", since there is only one footer.
                Dim areaCtrl As PortalPane = New PortalPane(Me, New PortalData.DataContext(PaneContext, FooterItem, Nothing, Nothing), ISubLayoutPane.ShowModeTypes.SHOW_DETAIL, PortalFieldTypes.All)
                areaCtrl.ID = "f"

                PrepareSubPane(FooterItem, areaCtrl.SubPane)

                If (TypeOf (areaCtrl.SubPane) Is PortalLayoutPane) Then
                    m_footerLayout = CType(areaCtrl.SubPane, PortalLayoutPane)
                    m_footerLayout.GetColWidthsFrom = PaneContext.Item
                    m_footerLayout.HideSubPanes = True
                    AddHandler m_footerLayout.LayoutChanged, AddressOf Me.LayoutChanged
                    AddHandler m_footerLayout.Command, AddressOf Me.Item_Command
                    AddHandler m_footerLayout.LayoutRepeaterItemDataBound, AddressOf Me.ItemDataBound

                    m_footerLayout.TableMode = PortalLayoutPane.TableModeTypes.TableModeInTable
                    ' The footer always uses the grid's show mode, as it is never repeated.
                    m_footerLayout.ShowMode = ShowMode
                    m_footerLayout.DestTable = lpDestTable
                    m_footerLayout.DestTableRow = currentRowHTMLRow

                    PrepareSubPane(HeaderItem, m_footerLayout)

                    ' The last argument is True unless an admin in detail mode is viewing.
                    m_footerLayout.CreateChildControlsIntoTable(lpDestTable, currentRowHTMLRow, _
                    Not PaneContext.Item.IsAdminable() Or Not (ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL))
                End If

                ' Add the footer (whether it is visible or not).
                m_sectionCellFooter.Controls.Add(areaCtrl)
            End If

            ' End of moving through the collection.

            ' Now sync the widths and finish off.
            Dim thisCols As Integer
            ' The widest of the three layouts sets the column span of every section cell, so the
            ' sections line up.
            thisCols = 0

            ' Each layout is asked for its value with the argument True; the largest answer
            ' becomes thisCols.
            If Not m_headerLayout Is Nothing Then
                If (m_headerLayout(True) > thisCols) Then thisCols = m_headerLayout(True)
            End If

            If Not m_bodyLayout Is Nothing Then
                If (m_bodyLayout(True) > thisCols) Then thisCols = m_bodyLayout(True)
            End If

            If Not m_footerLayout Is Nothing Then
                If (m_footerLayout(True) > thisCols) Then thisCols = m_footerLayout(True)
            End If

            ' Setting ColSpan on the section cells makes each section's inner cell span the full
            ' table width.
            If Not m_sectionCellHeader Is Nothing Then
                m_sectionCellHeader.ColSpan = CInt(thisCols)
            End If

            If Not m_sectionCellBody Is Nothing Then
                m_sectionCellBody.ColSpan = CInt(thisCols)
            End If

            If Not m_sectionCellFooter Is Nothing Then
                m_sectionCellFooter.ColSpan = CInt(thisCols)
            End If

            ' Only admins can resize columns, so only then are width changes saved.
            If PaneContext.Item.IsAdminable Then
                AddHandler lpDestTable.WidthsChanged, AddressOf Me.TableWidthsChanged
            End If

            ' The enclosing pane is told the client ID of the grid table.
            Dim thispane As PortalPane = PortalPane.GetPortalPane(Me)
            If Not thispane Is Nothing Then
                thispane.ChildLayoutClientID = lpDestTable.ClientID
            End If

            ' Widths come from the body layout and are resolved against the column count, so
            ' header and footer share the body's widths.
            If Not m_bodyLayout Is Nothing Then lpDestTable.Widths = PortalLayoutPane.ResolveSizes(m_bodyLayout.ColWidths, thisCols)

        End If

    End Sub

    ''' <summary>
    ''' Called when an admin resizes columns; the table's new widths go into the body layout and the
    ''' pane item is saved.
    ''' </summary>
    Public Sub TableWidthsChanged(ByVal sender As Object, ByVal args As EventArgs)
        Dim sablecontrol As PortalLayoutPane.HtmlTableWithColumnSizes
        sablecontrol = CType(sender, PortalLayoutPane.HtmlTableWithColumnSizes)

        ' Update the sizes (to be saved shortly thereafter when the control is saved) because the columns should have been resized.
        If (Not m_bodyLayout Is Nothing) Then m_bodyLayout.ColWidths = sablecontrol.Widths
        ' Saves the pane item right away, so resized widths persist without a separate save.
        PaneContext.Item.Save()
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
    End Sub

    ''' <summary>
    ''' Handles sort, save, paging, delete and page list commands itself and forwards everything
    ''' else through ItemCommand; state-changing cases end in DataBind so the grid is rebuilt.
    ''' </summary>
    Protected Overridable Sub Item_Command(ByVal sender As Object, ByVal e As ICommandPane.CommandEventArgs)
        Dim item As IPortalItem = e.Context.DataItem

        Select Case e.CommandName
            ' If we are being sorted then we get the field that we sort by, record the fact that it was sorted by and then sort the thing in here.
            ' Finally cause it to be rebound to flush away all the old structure.
            Case "sort"
                ' Only commands from a data pane, such as a heading with the "sort" type, can
                ' sort.
                Dim newsortBy As String
                If (TypeOf sender Is IDataPane) Then
                    newsortBy = e.Context.Item.Value("DataField")

                    ' Clicking the same heading again cycles the polarity 1 to -1 to 0: ((1+2) Mod
                    ' 3)-1 = -1, ((-1+2) Mod 3)-1 = 0, ((0+2) Mod 3)-1 = 1.
                    If (newsortBy = SortByField) Then
                        ' Polarity 0 turns the sort off, since CreateChildControls and
                        ' SortedCollection only sort when it is non-zero.
                        SortByFieldPolarity = ((SortByFieldPolarity + 2) Mod 3) - 1
                    Else
                        SortByField = newsortBy
                        SortByFieldPolarity = 1
                    End If
                    ' Rebuilds so the rows appear in the new order.
                    DataBind()
                End If
            Case "save"
                ' We go through the include the save being done. First we call all of the save handlers that can abort,
                ' then we allow them to run in the second.
                ' Then we work out what was to be saved and we save it.
                Dim savRequest As New IDataPane.SaveRequestArgs
                ' The save happens in two passes: every registered row control first validates,
                ' and only if none fails validation do they all apply their values in the second
                ' pass.
                savRequest.failValidation = False

                ' Go on through ad ask nicely
                savRequest.validating = True
                ' e.Success is set to False first, so a save stopped here is reported as failed to
                ' the caller.
                RaiseEvent ItemSaveRequest(Me, savRequest)
                e.Success = False

                ' One failed validation stops the whole save before any control updates.
                If savRequest.failValidation Then
                    PortalTrace.Current().Trace(PortalTrace.TraceTypeInfo, "Save aborted", "Validation Failed", Nothing, Nothing)
                    Exit Sub
                End If
                ' Second pass: controls write their values into their items, and any of them may
                ' set failUpdate.
                savRequest.validating = False
                RaiseEvent ItemSaveRequest(Me, savRequest)

                If savRequest.failUpdate Then
                    Exit Sub
                End If

                Dim upItem As IPortalItem
                Dim errorOccured As Boolean

                ' The edited item is the one to save in single-row mode; in EditingAll mode every
                ' item is saved instead.
                upItem = EditingItem
                errorOccured = False
                e.Success = True

                ' Anything that is added can then be updated.
                Dim catcher As New PortalItemErrorCatcher
                ' In EditingAll mode every item is saved inside one multiple save session of the
                ' first item's repository.
                If EditingAll Then
                    Dim containerItem As IPortalItem = Nothing
                    Dim rep As IPortalItemRepository = Nothing
                    ' The repository comes from the first entry, so the session is skipped when
                    ' the list is empty or starts with Nothing; items are then still saved one at
                    ' a time.
                    If (Collection.Count > 0) AndAlso (Not Collection(0) Is Nothing) Then
                        containerItem = Collection(0)
                        rep = containerItem.Repository
                    End If

                    ' Save all of the items within one multiple save session.

                    If Not rep Is Nothing Then
                        rep.BeginMultipleSave()
                    End If

                    ' Saving stops at the first item whose save the error catcher flags, and later
                    ' items are left unsaved.
                    For Each upItem In Collection
                        Try
                            catcher.BeginCatch(upItem)
                            upItem.Save()
                            If catcher.ErrorOccured Then
                                errorOccured = True
                                Exit For
                            End If
                        Finally
                            catcher.EndCatch()
                        End Try
                    Next

                    ' The session is ended even after a failed item, with errors caught against
                    ' the first item.
                    If Not rep Is Nothing Then
                        Try
                            catcher.BeginCatch(containerItem)
                            rep.EndMultipleSave()
                        Finally
                            catcher.EndCatch()
                        End Try
                    End If
                ElseIf Not upItem Is Nothing Then
                    ' A single edited item is saved in its own multiple save session; if nothing
                    ' is being edited nothing is saved and the command still succeeds.
                    Try
                        catcher.BeginCatch(upItem)
                        upItem.Repository.BeginMultipleSave()
                        upItem.Save()
                        upItem.Repository.EndMultipleSave()
                        If catcher.ErrorOccured Then errorOccured = True
                    Finally
                        catcher.EndCatch()
                    End Try
                End If

                ' Listeners hear a successful save only; a failed one leaves e.Success False.
                If Not errorOccured Then
                    RaiseEvent ItemCommand(sender, e)
                Else
                    e.Success = False
                End If

            ' Each paging command sets the start, selects the first item of the new page or clears
            ' the selection depending on AlwaysSelect, and rebuilds.
            Case "firstpage"
                PageStartIndex = 0
                If AlwaysSelect Then
                    ' Indexes the sorted copy, since the page start counts in the order pages are
                    ' shown.
                    SelectItem(CType(SortedCollection()(PageStartIndex), IPortalItem))
                Else
                    SelectItem(Nothing)
                End If
                DataBind()
            Case "lastpage"
                ' Paging commands do nothing when there is no page size.
                If PageSize > 0 Then
                    Dim cnt As Integer = Me.Collection.Count
                    ' Start of the last page: 25 items with page size 10 give 10 * Floor(24 / 10)
                    ' = 20.
                    PageStartIndex = CInt(PageSize * System.Math.Floor(CDbl(cnt - 1) / PageSize))
                    If AlwaysSelect Then
                        SelectItem(CType(SortedCollection()(PageStartIndex), IPortalItem))
                    Else
                        SelectItem(Nothing)
                    End If

                    DataBind()
                End If
            Case "nextpage"
                ' Next page moves one page on and clamps; 25 items at start 20 go to 30 and clamp
                ' back to 20.
                If PageSize > 0 Then
                    PageStartIndex += PageSize
                    EnsurePageIndexValid()
                    If AlwaysSelect Then
                        SelectItem(CType(SortedCollection()(PageStartIndex), IPortalItem))
                    Else
                        SelectItem(Nothing)
                    End If
                    DataBind()
                End If
            Case "prevpage"
                If PageSize > 0 Then
                    ' Previous page below 0 clamps back to 0.
                    PageStartIndex -= PageSize
                    EnsurePageIndexValid()
                    If AlwaysSelect Then
                        SelectItem(CType(SortedCollection()(PageStartIndex), IPortalItem))
                    Else
                        SelectItem(Nothing)
                    End If
                    DataBind()
                End If
            Case "delete"
                ' If we are deleting the highlighted item then we need to see if another item nearby should
                ' be highlighted and then clear the highlight.
                Dim itemToSelect As IPortalItem = Nothing

                ' Only deleting the highlighted item moves the selection; reference equality is
                ' used, not the ItemID.
                If (item Is HighlightedItem) Then
                    ' It if is the highlighted item then we select another one.
                    If AlwaysSelect Then
                        Dim itemidx As Integer
                        ' The neighbour is chosen by position in the unsorted Collection.
                        itemidx = Collection.IndexOf(item)

                        If itemidx >= 0 Then
                            ' With 5 items, deleting index 4 selects index 3, and deleting index 1
                            ' selects index 2.
                            If itemidx >= (Collection.Count - 1) Then
                                ' End of the list, just go back one
                                itemidx = System.Math.Max(0, Collection.Count - 2)
                            Else
                                ' Order: next id, prev id
                                itemidx += 1
                            End If

                            ' The range check guards against an index computed outside the list.
                            If (itemidx >= 0) And (itemidx < Collection.Count) Then
                                itemToSelect = CType(Collection(itemidx), IPortalItem)
                            Else
                                itemToSelect = Nothing
                            End If
                        End If
                    Else
                        ' We are going to actually deselect this one, not select another go to the oppisite
                        ' page and edit the thing that we are wanting to delete. Very confusing.
                        HighlightedItem = Nothing
                    End If
                    ' Listeners do the actual delete; the neighbour chosen beforehand is selected
                    ' only afterwards.
                    RaiseEvent ItemCommand(sender, e)
                    ' With AlwaysSelect off this selects Nothing, after the highlight was already
                    ' cleared.
                    SelectItem(itemToSelect)
                Else
                    ' We were not even approaching the currently highlighted item,
                    ' so just let the delete roll on through.
                    RaiseEvent ItemCommand(sender, e)
                End If
            Case "pagelist"
                If PageSize > 0 Then
                    Dim pageNum As Object
                    ' The page number, counted from 1, comes in the command's additional
                    ' arguments.
                    pageNum = CInt(e.AdditionalArguments)
                    ' Page 3 with page size 10 starts at index 20; out of range pages are clamped
                    ' next.
                    PageStartIndex = PageSize * (pageNum - 1)
                    EnsurePageIndexValid()
                    If AlwaysSelect Then
                        SelectItem(CType(SortedCollection()(PageStartIndex), IPortalItem))
                    Else
                        SelectItem(Nothing)
                    End If
                    DataBind()
                End If
            Case Else
                ' Commands not handled here, such as select or add, go to the listeners unchanged.
                RaiseEvent ItemCommand(sender, e)
        End Select

    End Sub

    ''' <summary>
    ''' Sets the highlight and tells listeners with a "select_nc" command whose context carries the
    ''' item; a listener that selects again during that event is ignored instead of looping.
    ''' </summary>
    Protected Overridable Sub SelectItem(ByVal item As IPortalItem)
        ' This function selects an item, but goes through and does not generate an inifinate loop
        ' for the selection event (which then tries to select the thing again).
        Static selected As Boolean = False

        ' The Static flag is per control instance and is reset in Finally, so an exception from a
        ' listener does not block later selections.
        If Not selected Then
            Try
                selected = True
                HighlightedItem = item

                Dim newContext As PortalData.DataContext
                newContext = New PortalData.DataContext(PaneContext, PaneContext.Item, item, Me)
                ' The context carries the pane item, the newly selected item as the data item, and
                ' this control as the source.
                RaiseEvent ItemCommand(Me, New ICommandPane.CommandEventArgs("select_nc", newContext, Nothing))
            Finally
                selected = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A copy of Collection in the sort order the pages show.
    ''' </summary>
    Private Function SortedCollection() As ArrayList
        ' A copy of Collection, so sorting never reorders the list the parent passed in.
        Dim items As New ArrayList(Collection)
        If Not (SortByField = "") And Not (SortByFieldPolarity = 0) Then items.Sort(New PortalItemSorter(SortByField, SortByFieldPolarity))
        Return items
    End Function

    ''' <summary>
    ''' Moves the page start to the page holding the item; it does nothing for -1 or when there is
    ''' no page size.
    ''' </summary>
    Protected Overridable Sub EnsureItemIsOnPage(ByVal itemID As Integer)
        Dim itemIndex As Integer = 0

        If (Not itemID = -1) And (PageSize > 0) Then
            ' The pages show the items in sort order, so the item is looked for in that order.
            For Each item As IPortalItem In SortedCollection()
                ' Items are matched by ItemID, so an ID that is not found leaves itemIndex at the
                ' item count, which EnsurePageIndexValid then clamps.
                If item.ItemID = itemID Then
                    Exit For
                End If
                itemIndex += 1
            Next

            ' Index 23 with page size 10 gives Floor(23 / 10) * 10 = 20.
            PageStartIndex = CInt(System.Math.Floor(itemIndex / PageSize) * PageSize)
            EnsurePageIndexValid()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the page start between 0 and the start of the last page; it does nothing without a
    ''' collection.
    ''' </summary>
    Protected Overridable Sub EnsurePageIndexValid()
        If Not Collection Is Nothing Then
            Dim itemCount As Integer = Collection.Count

            ' An empty list counts as one item, so the start is clamped to 0 instead of going
            ' negative.
            If itemCount = 0 Then
                itemCount = 1
            End If

            If PageStartIndex < 0 Then
                PageStartIndex = 0
            End If

            If PageStartIndex >= itemCount Then
                ' A start past the end goes to the last page, e.g. 25 items, page size 10 and
                ' start 30 give 10 * Floor(24 / 10) = 20.
                PageStartIndex = CInt(PageSize * System.Math.Floor(CDbl((itemCount - 1)) / PageSize))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called for each row control a section layout binds; it marks clickable rows, sets row and
    ''' cell classes, and decides each data pane's visibility, enablement, item state and save
    ''' participation.
    ''' </summary>
    Protected Overridable Sub ItemDataBound(ByVal sender As Object, ByVal e As ILayoutPane.LayoutRepeaterItemEventArgs)
        If Not PaneContext Is Nothing Then
            If PaneContext.Item Is Nothing Then
                Exit Sub
            End If

            ' Rows of a disabled grid are never editable, whatever the item says.
            Dim listIsEditable As Boolean = e.Item.IsEditable AndAlso Enabled
            ' True when the list is editable and some row is being edited, or all rows are.
            Dim iteminEditModeList As Boolean = (Not (EditingItemID = -1) Or EditingAll) And listIsEditable
            Dim isEditableItem As Boolean = False
            Dim isSelectedItem As Boolean = False

            ' Add a new row in...
            If Not e.DataItem Is Nothing Then
                ' Set up the class for all of the items depending on the underlying items
                ' attributes. This will set up things like colors and so on. If the item
                ' does not use a class then just store control all these without one.
                listIsEditable = (listIsEditable And e.DataItem.IsEnabled(e.Context, Nothing, Nothing, True))
                ' A row is in edit mode when its ID matches the edited ID or when everything is
                ' edited.
                isEditableItem = (e.DataItem.ItemID = EditingItemID Or EditingAll) And listIsEditable
                ' Compared by reference with HighlightedItem, which prefers the edited item.
                isSelectedItem = e.DataItem Is HighlightedItem
            End If

            ' We just have a decorator, not a needed control here. We need to make the control
            ' clickable and so on.
            If (e.Ctrl Is Nothing) Then
                ' A row decorator with no control is only made clickable when the action for the
                ' row's state exists: the edit action for edited rows, the selected action for the
                ' selected row, else the plain click action.
                Dim clickContext As PortalData.DataContext
                clickContext = New PortalData.DataContext(PaneContext, PaneContext.Item, e.DataItem, Me)

                e.RowClickable = False
                If Enabled Then
                    If isEditableItem Then
                        If (m_clickEditRowAction.ActionExists(clickContext)) Then
                            e.RowClickable = True
                        End If
                    ElseIf isSelectedItem Then
                        If (m_clickSelectedRowAction.ActionExists(clickContext)) Then
                            e.RowClickable = True
                        End If
                    Else
                        If (m_clickRowAction.ActionExists(clickContext)) Then
                            e.RowClickable = True
                        End If
                    End If
                End If
            ElseIf (TypeOf (e.Ctrl) Is IDataPane) Then
                ' For data panes the rules below work out lastPane, which decides Visible, and
                ' visibleControl, which decides Enabled; both are applied at the end.
                Dim sctrl As IDataPane = CType(e.Ctrl, IDataPane)
                Dim collectionCount As Integer = 0

                If Not (Collection Is Nothing) Then
                    collectionCount = Collection.Count
                End If

                Dim lastPane As Boolean = True
                Dim visibleControl As Boolean = True
                ' MaxItems of -1 or 0 means no limit, since only positive values are checked.
                Dim maxItems As Integer = PaneContext.Item.ItemSettings.GetIntSetting("MaxItems", -1)
                ' Some buttons are visible no matter what happens.
                visibleControl = sctrl.Enabled

                ' Now place a whole pile of logic to get what exists on this row.
                If (Not e.DataItem Is Nothing) Then
                    Dim addStyle As PortalStyles.PortalStyleReference

                    ' Odd data item indexes use the alternate style, so rows 1, 3 and 5 are shaded
                    ' differently from rows 0, 2 and 4.
                    Dim DataItemIndexOdd As Boolean = (((e.DataItemIndex >> 0) And 1) = 1)

                    Dim styleNames() As String
                    Dim styleComponents() As PortalStyleThemeComponent

                    ' Styles are tried in order, most specific first: selected, then alternate for
                    ' odd rows, then the plain surround.
                    If isSelectedItem Then
                        If (DataItemIndexOdd) Then
                            styleNames = New String() {"SelectedSurroundStyle", "AltFieldSurroundStyle", "FieldSurroundStyle"}
                            styleComponents = New PortalStyleThemeComponent() {PortalStyleThemeComponent.Selected, PortalStyleThemeComponent.Alternate, PortalStyleThemeComponent.Surround}
                        Else
                            styleNames = New String() {"SelectedSurroundStyle", "FieldSurroundStyle"}
                            styleComponents = New PortalStyleThemeComponent() {PortalStyleThemeComponent.Selected, PortalStyleThemeComponent.Surround}
                        End If
                    Else
                        If (DataItemIndexOdd) Then
                            styleNames = New String() {"AltFieldSurroundStyle", "FieldSurroundStyle"}
                            styleComponents = New PortalStyleThemeComponent() {PortalStyleThemeComponent.Alternate, PortalStyleThemeComponent.Surround}
                        Else
                            styleNames = New String() {"FieldSurroundStyle"}
                            styleComponents = New PortalStyleThemeComponent() {PortalStyleThemeComponent.Surround}
                        End If
                    End If

                    Dim styleName As String
                    Dim repeaterStyle As PortalStyleThemeComponent = PortalStyleThemeComponent.Surround

                    styleName = FieldClass

                    addStyle = Nothing
                    Dim componentNdx As Integer

                    componentNdx = 0
                    ' The first style the site resolves wins; the rest are not looked up.
                    For componentNdx = 0 To styleNames.Length - 1
                        ' Add the classname
                        Dim rectxtPane As PortalData.DataContext = New PortalData.DataContext(PaneContext, e.Item, e.DataItem, e.Ctrl)
                        addStyle = PaneContext.Site.Styles.ThemedStyle(e.Item, styleComponents(componentNdx), PaneContext.Item, rectxtPane, styleNames(componentNdx), True)
                        If Not addStyle Is Nothing Then Exit For
                    Next

                    ' The chosen class goes on both the cell and the row.
                    If (Not addStyle Is Nothing) Then
                        e.CellClass = addStyle.CSSClass
                        e.RowClass = addStyle.CSSClass
                    End If

                    ' True on the first row for an admin in detail mode, so save and cancel stay
                    ' visible for the layout to be edited.
                    Dim isFirstAdminRow As Boolean = e.Item.IsAdminable AndAlso (ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL) AndAlso (e.DataItemIndex = 0)

                    ' Each button type has its own rule; data types not listed are treated as
                    ' field values.
                    Select Case sctrl.DataType
                        Case ("add")
                            ' Add is hidden during single-row editing, on a non-editable list, or
                            ' when the list has reached MaxItems, e.g. 10 items with MaxItems 10.
                            lastPane = Not ((iteminEditModeList And Not EditingAll) OrElse (Not listIsEditable) OrElse ((maxItems > 0) AndAlso (collectionCount >= maxItems)))
                        Case ("select")
                            ' Select is shown only when no row is in edit mode and the grid is
                            ' enabled.
                            lastPane = (Not iteminEditModeList) And Enabled
                        Case ("edit")
                            ' Edit is shown when nothing is being edited and both list and item
                            ' are editable.
                            lastPane = (Not iteminEditModeList) And listIsEditable And e.DataItem.IsEditable
                        Case ("cancel")
                            ' Cancel works as a save for heading buttons (don't try to delete all the items).
                            lastPane = (iteminEditModeList And isEditableItem) Or isFirstAdminRow
                        Case ("delete")
                            ' Delete is hidden on non-editable rows, and during single-row editing
                            ' when DisableEditDuringDelete is set.
                            lastPane = Not (DisableEditDuringDelete AndAlso (iteminEditModeList And Not EditingAll)) _
                                AndAlso listIsEditable AndAlso e.DataItem.IsEditable
                        Case ("save")
                            ' Save is shown on rows in edit mode and on the first admin row.
                            lastPane = (iteminEditModeList And isEditableItem) Or isFirstAdminRow
                        Case ("nextpage"), ("lastpage")
                            ' Paging buttons exist only when the list is longer than a page; next
                            ' and last are enabled only before the last page: 25 items, size 10,
                            ' start 10 gives 10 < 15, start 20 gives 20 < 15, which is False.
                            lastPane = ((PageSize > 0) And (collectionCount > PageSize))
                            visibleControl = (PageStartIndex < collectionCount - PageSize) And (Not (iteminEditModeList And Not EditingAll))
                        Case ("prevpage"), ("firstpage")
                            lastPane = ((PageSize > 0) And (collectionCount > PageSize))
                            ' First and previous are enabled only after the first page, and all
                            ' paging is disabled while a single row is being edited.
                            visibleControl = ((PageStartIndex > 0) And (Not (iteminEditModeList And Not EditingAll)))
                        Case ("pagelist")
                            lastPane = ((PageSize > 0) And (collectionCount > PageSize))
                            If lastPane Then
                                visibleControl = (Not (iteminEditModeList And Not EditingAll))
                                ' The page list runs from 1 to the page count, with the current
                                ' page selected.
                                sctrl.MinValue = 1
                                ' The page count rounds up: 25 or 26 items with page size 10
                                ' give 34 \ 10 = 3 and 35 \ 10 = 3.
                                sctrl.MaxValue = (collectionCount + PageSize - 1) \ PageSize
                                ' Start 20 with page size 10 shows page 3.
                                sctrl.Value = CInt(PageStartIndex / PageSize) + 1
                            End If
                        Case ("tree"), ("tree_wsh")
                            Dim equal_separators() As Char

                            ' The separators come from FieldSeparator, or slash and backslash when
                            ' it is empty.
                            Dim separator As String = e.Item.Value("FieldSeparator")
                            If separator = "" Then
                                equal_separators = New Char() {"/"c, "\"c}
                            Else
                                equal_separators = separator.ToCharArray()
                            End If

                            Dim ipc As PortalData.DataContext = New PortalData.DataContext(PaneContext, e.Item, e.DataItem, Nothing)
                            ' The path is a scripted value evaluated against this row.
                            Dim value As String = PortalScript.PortalScriptedValue.EvalToString(e.Item.Value("PathValue"), ipc, Nothing, Nothing, Nothing)

                            Dim indent As String = ""
                            Dim nextValue As Integer = 0
                            ' As for "indent", one step per separator after position 0 that is not
                            ' the last character, with the same "&nbsp;" step.
                            While nextValue >= 0 AndAlso nextValue < value.Length - 1
                                ' "/a/b/" gives one step: the slash at 2 counts, the slash at 0 is
                                ' never tested and the one at 4 is the last character. "a/b/c"
                                ' gives two steps.
                                nextValue = value.IndexOfAny(equal_separators, nextValue + 1)
                                If nextValue > 0 AndAlso nextValue < (value.Length - 1) Then indent &= "&nbsp;"
                            End While

                            ' The indent goes into a memory-only item that becomes the control's
                            ' data item, so the control shows the indent instead of the row's own
                            ' data.
                            Dim newItem As PortalItemSimple = New PortalItemSimple(New PortalItemRepositoryMemory())
                            newItem.ItemSettings.SetSetting("Indent", indent, Nothing)

                            sctrl.DataField = "Indent"
                            CType(e.Ctrl, IPortalItemControl).PaneContext.DataItem = newItem

                        Case ("indent")
                            Dim equal_separators() As Char

                            Dim separator As String = e.Item.Value("FieldSeparator")
                            If separator = "" Then
                                equal_separators = New Char() {"/"c, "\"c}
                            Else
                                equal_separators = separator.ToCharArray()
                            End If

                            Dim ipc As PortalData.DataContext = New PortalData.DataContext(PaneContext, e.Item, e.DataItem, Nothing)
                            Dim value As String = PortalScript.PortalScriptedValue.EvalToString(e.Item.Value("PathValue"), ipc, Nothing, Nothing, Nothing)

                            Dim indent As String = ""
                            ' Uses the scripted IndentText as the step, or "&nbsp;" when that
                            ' evaluates to empty; the counting is the same as for "tree".
                            Dim indentValueValue As Object = PortalScript.PortalScriptedValue.EvalToString(e.Item.Value("IndentText"), ipc, Nothing, Nothing, Nothing)
                            If indentValueValue = "" Then
                                indentValueValue = "&nbsp;"
                            End If

                            Dim nextValue As Integer = 0

                            While nextValue >= 0 AndAlso nextValue < value.Length - 1
                                nextValue = value.IndexOfAny(equal_separators, nextValue + 1)
                                ' With IndentText "--" and path "a/b/c" the indent is "----".
                                If nextValue > 0 AndAlso nextValue < (value.Length - 1) Then
                                    indent += PortalHelper.SafeCStr(indentValueValue, "", Nothing)
                                End If
                            End While

                            Dim newItem As PortalItemSimple = New PortalItemSimple(New PortalItemRepositoryMemory())
                            newItem.ItemSettings.SetSetting("Indent", indent, Nothing)

                            sctrl.DataField = "Indent"
                            CType(e.Ctrl, IPortalItemControl).PaneContext.DataItem = newItem

                        Case ("group")
                            ' A group heading shows on the first row and wherever GroupValue
                            ' differs from the previous row of the same data list; it is never
                            ' enabled.
                            If (e.DataItemIndex > 0) Then
                                Dim ipc1 As PortalData.DataContext = New PortalData.DataContext(PaneContext, e.Item, CType(e.DataItemList(e.DataItemIndex - 1), IPortalItem), Nothing)
                                Dim ipc2 As PortalData.DataContext = New PortalData.DataContext(PaneContext, e.Item, e.DataItem, Nothing)

                                Dim valueValue As Object = e.Item.Value("GroupValue")
                                Dim value1 As String = PortalScript.PortalScriptedValue.EvalToString(CType(valueValue, String), ipc1, Nothing, Nothing, Nothing)
                                Dim value2 As String = PortalScript.PortalScriptedValue.EvalToString(CType(valueValue, String), ipc2, Nothing, Nothing, Nothing)

                                ' Values are compared as evaluated text, so "1" and "1.0" start a
                                ' new group.
                                lastPane = (value1 <> value2)
                            ElseIf (e.DataItemIndex = 0) Then
                                lastPane = True
                            Else
                                lastPane = False
                            End If

                            visibleControl = False
                        Case ("total")
                            Dim isLast As Boolean = False
                            ' A total shows on the last row of a run of equal GroupValue, the end
                            ' of the list or a change of value, and is never enabled.
                            Dim valueValue As Object = e.Item.Value("GroupValue")
                            Dim _totalValueValue As Object = e.Item.Value("TotalValue")

                            Dim ipc0 As PortalData.DataContext = New PortalData.DataContext(PaneContext, e.Item, e.DataItem, Nothing)
                            Dim value0 As String = PortalScript.PortalScriptedValue.EvalToString(CType(valueValue, String), ipc0, Nothing, Nothing, Nothing)

                            ' The last row of the data list always closes its run.
                            If (e.DataItemIndex = (e.DataItemList.Count - 1)) Then
                                isLast = True
                            Else
                                Dim ipc1 As PortalData.DataContext = New PortalData.DataContext(PaneContext, e.Item, CType(e.DataItemList(e.DataItemIndex + 1), IPortalItem), Nothing)
                                Dim value1 As String = PortalScript.PortalScriptedValue.EvalToString(CType(valueValue, String), ipc1, Nothing, Nothing, Nothing)
                                isLast = (value0 <> value1)
                            End If

                            If (isLast) Then
                                Dim totalValue As Object = CType(0, Decimal)
                                Dim totalList As ArrayList = New ArrayList

                                ' Walks back from this row while GroupValue matches, collecting
                                ' TotalValue; rows with groups A, A, B and totals 3, 4, 5 give 7
                                ' on the second row.
                                For ndx As Integer = e.DataItemIndex To 0 Step -1
                                    Dim ipc2 As PortalData.DataContext = New PortalData.DataContext(PaneContext, e.Item, CType(e.DataItemList(ndx), IPortalItem), Nothing)
                                    Dim value2 As String = PortalScript.PortalScriptedValue.EvalToString(CType(valueValue, String), ipc2, Nothing, Nothing, Nothing)

                                    If Not (value2 = value0) Then
                                        Exit For
                                    End If

                                    totalList.Add(PortalScript.PortalScriptedValue.Eval(CType(_totalValueValue, String), ipc2, Nothing, Nothing, Nothing))
                                Next

                                If (totalValue Is Nothing) Then totalValue = 0
                                ' CalcTotal can return Nothing when no value was numeric, and the
                                ' result is stored as it is.
                                totalValue = CalcTotal(totalList, e.Item.Value("TotalType"))

                                Dim newItem As PortalItemSimple = New PortalItemSimple(New PortalItemRepositoryMemory)
                                newItem.ItemSettings.SetSetting("Total", totalValue, Nothing)

                                sctrl.DataField = "Total"
                                CType(e.Ctrl, IPortalItemControl).PaneContext.DataItem = newItem
                            End If

                            ' Only the row that closes a run shows its total.
                            lastPane = isLast
                            visibleControl = False
                        Case Else
                            ' Unhandled, enabled only for the item being edited.
                            visibleControl = isEditableItem
                    End Select


                    Dim itemHidden As IDataPane.ItemStates
                    itemHidden = sctrl.Hide
                    Dim itemState As IDataPane.ItemStates = 0
                    ' An editable row while EditingItemID is -4 gets the Add state; other edited
                    ' rows get Edit, the selected row Selected, and the rest Normal.
                    If isEditableItem And (EditingItemID = -4) Then
                        itemState = IDataPane.ItemStates.Add
                    ElseIf isEditableItem Then
                        itemState = IDataPane.ItemStates.Edit
                    ElseIf isSelectedItem Then
                        itemState = IDataPane.ItemStates.Selected
                    Else
                        itemState = IDataPane.ItemStates.Normal
                    End If
                    sctrl.ItemState = itemState

                    ' Hide is a set of state flags; a control hidden for the row's current state
                    ' is made invisible.
                    If ((itemHidden And itemState) <> 0) Then
                        ' Something has been hidden, so adjust the display constrants a bit
                        lastPane = False
                    End If

                    ' Only controls on edited rows that stay visible (lastPane narrows Visible
                    ' below) join the two-pass save in Item_Command.
                    If isEditableItem AndAlso e.Ctrl.Visible AndAlso lastPane Then
                        ' We want to know when something is saved so that we can save the repeater box.
                        AddItemSaveRequestHandler(AddressOf sctrl.OnSaveRequest)
                    End If
                Else
                    ' Rows without a data item are heading or footer rows and follow their own
                    ' rules.
                    Dim grecContext As PortalData.DataContext = New PortalData.DataContext(PaneContext, e.Item, Nothing, e.Ctrl)
                    Dim addStyle As PortalStyles.PortalStyleReference
                    addStyle = Nothing
                    addStyle = PaneContext.Site.Styles.ThemedStyle(e.Item, PortalStyleThemeComponent.Surround, PaneContext.Item, grecContext, "FieldSurroundStyle", True)

                    ' The cell class is FieldClass, applied only when the site resolves a themed
                    ' surround style.
                    If Not (addStyle Is Nothing) Then
                        e.CellClass = FieldClass
                    End If

                    Select Case (sctrl.DataType)
                        Case ("sort")
                            ' Sorting is always available from the heading.
                            visibleControl = True
                        Case ("add")
                            ' Heading add uses the same rule as the row add: hidden during
                            ' single-row editing, on a non-editable list, or at MaxItems.
                            lastPane = (Not ((Not EditingAll) AndAlso iteminEditModeList) And listIsEditable) AndAlso Not ((maxItems > 0) AndAlso (collectionCount >= maxItems))
                        Case ("nextpage"), ("lastpage")
                            lastPane = ((PageSize > 0) And (collectionCount > PageSize))
                            visibleControl = (PageStartIndex < collectionCount - PageSize) And (Not (iteminEditModeList And Not EditingAll))
                        Case ("prevpage"), ("firstpage")
                            lastPane = ((PageSize > 0) And (collectionCount > PageSize))
                            visibleControl = (PageStartIndex > 0) And (Not (iteminEditModeList And Not EditingAll))
                        Case ("pagelist")
                            lastPane = ((PageSize > 0) And (collectionCount > PageSize))
                            If lastPane Then
                                visibleControl = (Not (iteminEditModeList And Not EditingAll))
                                sctrl.MinValue = 1
                                ' Rounds up like the row version: 25 items with page size 10 give
                                ' Floor(34 / 10) = 3 pages.
                                sctrl.MaxValue = CInt(System.Math.Floor(CDbl(collectionCount + PageSize - 1) / PageSize))
                                sctrl.Value = CInt(PageStartIndex / PageSize) + 1
                            End If
                        Case ("total")
                            Dim _totalValueValue As Object = e.Item.Value("TotalValue")

                            ' A heading total covers the whole unsorted Collection, not just the
                            ' rows on the page.
                            Dim totalList As Object() = New Object(collectionCount - 1) {}
                            Dim totalValue As Object = CType(0, Decimal)

                            For ndx As Integer = 0 To collectionCount - 1
                                Dim ipc2 As PortalData.DataContext = New PortalData.DataContext(PaneContext, e.Item, CType(Collection(ndx), IPortalItem), Nothing)
                                totalList(ndx) = PortalScript.PortalScriptedValue.Eval(CType(_totalValueValue, String), ipc2, Nothing, Nothing, Nothing)
                            Next

                            totalValue = CalcTotal(totalList, e.Item.Value("TotalType"))

                            ' A heading total with no numeric values shows 0 instead of Nothing.
                            If (totalValue Is Nothing) Then totalValue = 0

                            Dim newItem As PortalItemSimple = New PortalItemSimple(New PortalItemRepositoryMemory())
                            newItem.ItemSettings.SetSetting("Total", totalValue, Nothing)

                            sctrl.DataField = "Total"
                            CType(e.Ctrl, IPortalItemControl).PaneContext.DataItem = newItem

                            visibleControl = False
                    End Select
                End If

                ' Both flags are ANDed with their current values, so these rules can hide or
                ' disable a control but never bring back one that was already off.
                e.Ctrl.Visible = e.Ctrl.Visible And lastPane
                sctrl.Enabled = sctrl.Enabled And visibleControl
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reduces the values by TotalType: sum, count, min, max or average, case-insensitive, with
    ''' Nothing and "" treated as sum; any other type returns Nothing.
    ''' </summary>
    Private Function CalcTotal(ByVal list As IList, ByVal type As String) As Object
        If (type Is Nothing) Then type = "sum"
        Dim count As Integer = 0
        Dim total As Object = Nothing

        Select Case type.ToLower()
            ' Sums only values that pass IsNumeric; if none do the result is Nothing rather than
            ' 0.
            Case "", "sum"
                total = CType(0, Decimal)
                Dim listNdx As Object
                For Each listNdx In list
                    If (IsNumeric(listNdx)) Then
                        total += PortalHelper.SafeCDouble(listNdx, 0)
                        count += 1
                    End If
                Next
                If (count = 0) Then total = Nothing
            ' Count returns the number of entries, numeric or not, Nothing included.
            Case "count"
                Return list.Count
            Case "min"
                Dim listNdx As Object
                Dim ex As Exception
                total = Nothing
                For Each listNdx In list
                    Try
                        If ((listNdx IsNot Nothing)) Then
                            ' Values are compared late-bound; an entry that cannot be compared
                            ' throws and is skipped, and Nothing entries are ignored.
                            If total Is Nothing OrElse listNdx < total Then total = listNdx
                        End If
                    Catch ex
                        ' Just don't add
                    End Try
                Next
            Case "max"
                Dim listNdx As Object
                Dim ex As Exception
                total = Nothing
                For Each listNdx In list
                    Try
                        If ((listNdx IsNot Nothing)) Then
                            If total Is Nothing OrElse listNdx > total Then total = listNdx
                        End If
                    Catch ex
                        ' Just don't add
                    End Try
                Next
            ' Averages only numeric values: 2, "x" and 4 give 6 / 2 = 3; no numeric values give
            ' Nothing.
            Case "average"
                Dim listNdx As Object
                total = CType(0, Decimal)
                For Each listNdx In list
                    If (IsNumeric(listNdx)) Then
                        total += PortalHelper.SafeCDouble(listNdx, 0)
                        count += 1
                    End If
                Next

                If (count > 0) Then
                    total /= count
                Else
                    total = Nothing
                End If
        End Select


        Return total
    End Function

    ''' <summary>
    ''' Performs the action for a clicked body row, chosen by the same order as the clickable test
    ''' in ItemDataBound: edit action for edited rows, selected action for the selected row, else
    ''' the plain click action.
    ''' </summary>
    Private Sub BodyLayout_ClickRow(ByVal sender As Object, ByVal e As PortalItemEventArgs) Handles m_bodyLayout.ClickRow
        ' Editability starts from the pane item here, while ItemDataBound starts from the section
        ' item of the row.
        Dim listIsEditable As Boolean = PaneContext.Item.IsEditable AndAlso Enabled
        Dim iteminEditModeList As Boolean = (Not (EditingItemID = -1) Or EditingAll) And listIsEditable
        Dim isEditableItem As Boolean = False
        Dim isSelectedItem As Boolean = False

        Dim clickContext As PortalData.DataContext
        clickContext = New PortalData.DataContext(PaneContext, PaneContext.Item, e.Item, Me)

        ' Add a new row in...
        If Not e.Item Is Nothing Then
            ' Set up the class for all of the items depending on the underlying items
            ' attributes. This will set up things like colors and so on. If the item
            ' does not use a class then just store control all these without one.
            listIsEditable = (listIsEditable And e.Item.IsEnabled(clickContext, Nothing, Nothing, True))
            isEditableItem = (e.Item.ItemID = EditingItemID Or EditingAll) And listIsEditable
            isSelectedItem = e.Item Is HighlightedItem
        End If

        Dim SelActionHandled As Boolean

        ' The Edit action button is always abailable for clickable items
        If isEditableItem Then
            ' The handled flag is reset before each action, and the action reports through it.
            SelActionHandled = False
            m_clickEditRowAction.PerformAction(clickContext, Nothing, False, SelActionHandled)
        ElseIf isSelectedItem Then
            SelActionHandled = False
            m_clickSelectedRowAction.PerformAction(clickContext, Nothing, False, SelActionHandled)
        Else
            SelActionHandled = False
            m_clickRowAction.PerformAction(clickContext, Nothing, False, SelActionHandled)
        End If
    End Sub

    ' This little subroutine places a newly added layout item at the end of the rows (vertical)
    ' or at the end of the columns (horizontal).
    Protected Sub NewLayoutItemPrep(ByVal sender As Object, ByVal args As ILayoutPane.LayoutChangedEventArgs) Handles m_bodyLayout.NewLayoutItem, m_headerLayout.NewLayoutItem, m_footerLayout.NewLayoutItem
        ' New items added in the layout designer are placed at the end of the grid: below the last
        ' row in a vertical layout, after the last column in a horizontal one.
        Dim layout As LayoutTypes = PortalGridView.LayoutFormat(Me.PaneContext.Item)

        If TypeOf (sender) Is PortalLayoutPane Then
            Dim Pane As PortalLayoutPane = CType(sender, PortalLayoutPane)
            Select Case layout
                Case LayoutTypes.Vertical

                    ' Vertical layouts put the new item on a new row at column 0.
                    args.Item.ItemSettings.SetSetting("Row", Pane.MaxRowSpan)
                    args.Item.ItemSettings.SetSetting("Column", 0)

                Case LayoutTypes.Horizontal
                    args.Item.ItemSettings.SetSetting("Row", 0)
                    ' Horizontal layouts put it on row 0 in the column the layout reports for
                    ' True.
                    args.Item.ItemSettings.SetSetting("Column", Pane(True))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Commands sent to the grid from outside are passed to listeners without any of Item_Command's
    ''' handling.
    ''' </summary>
    Public Sub OnCommand(ByVal e As ICommandPane.CommandEventArgs) Implements ICommandPane.OnCommand
        RaiseEvent ItemCommand(Me, e)
    End Sub
#End Region

End Class
