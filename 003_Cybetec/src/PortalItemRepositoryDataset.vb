''' <summary>
''' Serves portal items from an in-memory DataTable, wrapping each row in a PortalItemDataset and
''' leaving the actual loading and saving to subclasses through BuildDataCollection and
''' SaveDataCollection. BuildFromItem must run first. It evaluates the pane item's Filter setting
''' together with the data-link criteria and hands that filter to BuildDataCollection. It then
''' optionally narrows and sorts the table through a DataView, reads the Key setting, and lets
''' ReadItems turn each visible row into an item. The context and pane item captured by that build
''' are reused by later SaveItem calls, which add a row for a new item, call SaveDataCollection and
''' derive the item ID from the row's key columns.
''' </summary>
Public MustInherit Class PortalItemRepositoryDataset
    Implements IPortalItemRepository, cybetec.IPortalItemRepositoryTyped

    ' Properties
    Public m_items As New System.Data.DataTable
    ''' <summary>
    ''' Flat list behind enumeration, Count, Item and the name and ID lookups. ReadItems and
    ''' AttachItem append to it, while Filter and DetachItem remove from it.
    ''' </summary>
    Public m_itemList As New System.Collections.ArrayList
    ''' <summary>
    ''' Container that ReadItems attaches each wrapped row to as a child; it is what the Collection
    ''' property returns.
    ''' </summary>
    Public m_collection As New PortalItemSimple(Me)
    ''' <summary>
    ''' Set by BuildFromItem only when a filter or sort text is present, and cleared there if
    ''' applying them throws; when Nothing, ReadItems walks the table rows in table order.
    ''' </summary>
    Public m_dataView As System.Data.DataView
    ''' <summary>
    ''' Counter for fallback IDs in GenerateItemID; ReadItems resets it to zero, so fallback IDs
    ''' restart at 1 on each read.
    ''' </summary>
    Protected m_primaryKeyCount As Integer
    ''' <summary>
    ''' Column names taken from the pane item's "Key" setting; Nothing makes GenerateItemID use the
    ''' table's own PrimaryKey columns instead.
    ''' </summary>
    Protected m_primaryKeys As String()
    ''' <summary>
    ''' Context captured by a successful BuildFromItem and passed to SaveDataCollection on every
    ''' later SaveItem.
    ''' </summary>
    Protected m_savedContext As PortalData.DataContext

    ' Events
    Public Event ItemAdded As IPortalItemRepository.ItemAddedEventHandler Implements IPortalItemRepository.ItemAdded
    Public Event ItemDeleted As IPortalItemRepository.ItemDeletedEventHandler Implements IPortalItemRepository.ItemDeleted
    ''' <summary>
    ''' Raised by OnError and directly by BuildFromItem when the row filter or sort text cannot be
    ''' applied.
    ''' </summary>
    Public Event ReportError As IPortalItemRepository.ReportErrorEventHandler Implements IPortalItemRepository.ReportError
    ''' <summary>
    ''' Raised through OnSelectorChanged whenever a scripted setting or the link criteria report a
    ''' selector change.
    ''' </summary>
    Public Event DataSourceChanged As IPortalItemRepository.DataSourceChangedEventHandler Implements IPortalItemRepository.DataSourceChanged


    ''' <summary>
    ''' States held by the Status property; this class stores the value but does not set it itself.
    ''' </summary>
    Public Enum RepositoryStatus
        Empty
        Empty_InvalidDataSource
        Empty_InvalidDataLink
        Populated
    End Enum

#Region "Required Implementations"
    Private m_name As String
    Private m_attributes As New System.Collections.Generic.List(Of PortalItemRepositoryAttribute)
    Private m_defaultCulture As System.Globalization.CultureInfo = globalization.CultureInfo.InvariantCulture
    Private m_siteInfo As PortalSites.SiteInfo
    Private m_relatedRepositories As New IPortalItemRepository.RepositoryCollection  'repositories that are related to items in this repository...

    Private m_dataSet As System.Data.DataSet 'entire dataset, may have multiple tables...
    Private m_sourceItem As IPortalItem = Nothing
    ''' <summary>
    ''' Copy of context.DataItem taken at the start of each BuildFromItem call.
    ''' </summary>
    Private m_dataItem As IPortalItem = Nothing

    Public MustOverride Function GetAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal getOnly As Boolean = False) As System.Collections.IList Implements IPortalItemRepository.GetAdminFieldList

    ''' <summary>
    ''' Must fill Table for the given pane item. The filter text goes in ByRef: any non-empty text
    ''' left in it afterwards is applied on the client as the DataView RowFilter. Returning False
    ''' makes BuildFromItem skip the view, the keys and ReadItems.
    ''' </summary>
    Protected MustOverride Function BuildDataCollection(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, ByVal options As IPortalItemRepository.BuildOptions, ByRef filter As String) As Boolean

    ''' <summary>
    ''' Called by SaveItem with the build's Source item, the item being saved and the saved context;
    ''' True means SaveItem may report success and assign an ID.
    ''' </summary>
    Protected MustOverride Function SaveDataCollection(ByVal paneItem As IPortalItem, ByVal savedItem As IPortalItem, ByVal context As PortalData.DataContext) As Boolean

    ''' <summary>
    ''' Stored only; of the three creation flags, CreateItem passes CreateColsIfMissing on to new
    ''' items.
    ''' </summary>
    Private m_createFileIfMissing As Boolean = False
    Private m_createTableIfMissing As Boolean = False
    Private m_createColsIfMissing As Boolean = False

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Lets the site be set at construction instead of through the SiteInfo property.
    ''' </summary>
    Public Sub New(ByVal SiteInfo As PortalSites.SiteInfo)
        Me.SiteInfo = SiteInfo
    End Sub

    Public Property Name() As String Implements IPortalItemRepository.Name
        Get
            Return Me.m_name
        End Get
        Set(ByVal Value As String)
            Me.m_name = Value
        End Set
    End Property

    Public ReadOnly Property Attributes() As System.Collections.Generic.List(Of PortalItemRepositoryAttribute) Implements IPortalItemRepository.Attributes
        Get
            Return Me.m_attributes
        End Get
    End Property

    Public Property DefaultCulture() As System.Globalization.CultureInfo Implements IPortalItemRepository.DefaultCulture
        Get
            Return Me.m_defaultCulture
        End Get
        Set(ByVal value As System.Globalization.CultureInfo)
            Me.m_defaultCulture = value
        End Set
    End Property

    Public Property SiteInfo() As PortalSites.SiteInfo Implements IPortalItemRepository.SiteInfo
        Get
            Return Me.m_siteInfo
        End Get
        Set(ByVal value As PortalSites.SiteInfo)
            Me.m_siteInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Column names of the current table in column order, or an empty list when there is no table.
    ''' </summary>
    Public ReadOnly Property GetCommonSettings() As System.Collections.IList Implements IPortalItemRepository.GetCommonSettings
        Get
            Dim data As New System.Collections.ArrayList
            If Not Me.m_items Is Nothing Then
                Dim column As System.Data.DataColumn
                For Each column In Me.m_items.Columns
                    data.Add(column.ColumnName)
                Next
            End If
            Return data
        End Get
    End Property

    ''' <summary>
    ''' Runs parallel to GetCommonSettings, giving each column's .NET type name (for example
    ''' "Int32") at the same index, with "String" when a column has no type.
    ''' </summary>
    Public ReadOnly Property GetCommonTypes() As System.Collections.IList Implements IPortalItemRepositoryTyped.GetCommonTypes
        Get
            Dim data As New System.Collections.ArrayList
            If Not Me.m_items Is Nothing Then
                Dim column As System.Data.DataColumn
                For Each column In Me.m_items.Columns
                    If Not column.DataType Is Nothing Then
                        data.Add(column.DataType.Name)
                    Else
                        data.Add("String")
                    End If
                Next
            End If
            Return data
        End Get
    End Property

    Public ReadOnly Property RelatedRepositories() As IPortalItemRepository.RepositoryCollection Implements IPortalItemRepository.RelatedRepositories
        Get
            Return Me.m_relatedRepositories
        End Get
    End Property

    Public ReadOnly Property Collection() As IPortalItem Implements IPortalItemRepository.Collection
        Get
            Return Me.m_collection
        End Get
    End Property

    ''' <summary>
    ''' Replacing the table does not rebuild the items; they keep pointing at rows of the previous
    ''' table until ReadItems runs again.
    ''' </summary>
    Public Property Table() As System.Data.DataTable
        Get
            Return Me.m_items
        End Get
        Set(ByVal value As System.Data.DataTable)
            Me.m_items = value
        End Set
    End Property

    Public Property DataSet() As System.Data.DataSet
        Get
            Return Me.m_dataSet
        End Get
        Set(ByVal value As System.Data.DataSet)
            Me.m_dataSet = value
        End Set
    End Property

    ''' <summary>
    ''' Removes in place every item the link test rejects. The index only advances when an item is
    ''' kept, so the item that slides down is still tested. For [A, B, C] with B rejected: at i=1 B
    ''' is removed, C moves to index 1 and is tested next. The table rows and m_collection are left
    ''' untouched.
    ''' </summary>
    Public Sub Filter(ByVal filter As cybetec.PortalData.DataCollection.DataLinkTest) Implements IPortalItemRepository.Filter
        Dim i As Integer
        Dim item As IPortalItem = Nothing

        While i < Me.m_itemList.Count
            item = Me.m_itemList(i)
            If filter.Test(item) = False Then
                Me.m_itemList.RemoveAt(i)
            Else
                i += 1
            End If
        End While
    End Sub


    ''' <summary>
    ''' The item that defined this repository.  Useful to get parameters of presentation or source example
    ''' </summary>
    Public Property Source() As IPortalItem Implements IPortalItemRepository.Source
        Set(ByVal value As IPortalItem)
            Me.m_sourceItem = value
        End Set
        Get
            Return Me.m_sourceItem
        End Get
    End Property

    ''' <summary>
    ''' Set from context.DataItem at the start of BuildFromItem.
    ''' </summary>
    Public Property DataItem() As IPortalItem
        Set(ByVal value As IPortalItem)
            Me.m_dataItem = value
        End Set
        Get
            Return Me.m_dataItem
        End Get
    End Property

    Public Property CreateFileIfMissing() As Boolean
        Get
            Return Me.m_createFileIfMissing
        End Get
        Set(ByVal Value As Boolean)
            Me.m_createFileIfMissing = Value
        End Set
    End Property

    Public Property CreateTableIfMissing() As Boolean
        Get
            Return Me.m_createTableIfMissing
        End Get
        Set(ByVal Value As Boolean)
            Me.m_createTableIfMissing = Value
        End Set
    End Property

    Public Property CreateColsIfMissing() As Boolean
        Get
            Return Me.m_createColsIfMissing
        End Get
        Set(ByVal Value As Boolean)
            Me.m_createColsIfMissing = Value
        End Set
    End Property

    Private m_status As RepositoryStatus
    Public Property Status() As RepositoryStatus
        Get
            Return Me.m_status
        End Get
        Set(ByVal value As RepositoryStatus)
            Me.m_status = value
        End Set
    End Property

    Private m_validDataLink As Boolean = True
    Public Property ValidDataLink() As Boolean
        Get
            Return Me.m_validDataLink
        End Get
        Set(ByVal value As Boolean)
            Me.m_validDataLink = value
        End Set
    End Property


#End Region


#Region "building the repository"

    ''' <summary>
    ''' Adds one choice field, stored under settingPrefix &amp; "ConnectionString", listing each
    ''' connection string available for the provider. Each option's text and value are the same
    ''' string, and the field index is offset by 2 from fieldIndexStart.
    ''' </summary>
    Public Overridable Sub AddConnectionFieldList(ByVal fieldlist As System.Collections.IList, ByVal provider As String, ByVal item As IPortalItem, ByVal context As PortalData.DataContext, ByVal settingPrefix As String, ByVal fieldsubgroup As FieldSubGroup, Optional ByVal fieldIndexStart As Integer = 0)
        ' Connection String
        Dim fieldDesc As New FieldDescriptor(fieldsubgroup, "ConnectionString", fieldIndexStart + 2)
        Dim fieldChoice As New PortalFieldChoice(item, settingPrefix & "ConnectionString", fieldDesc, False, True)
        For Each AvailableConnect As String In PortalAppDB.AvailableConnectionStrings(context, provider)
            fieldChoice.AddItem(AvailableConnect, AvailableConnect, False)
        Next
        fieldlist.Add(fieldChoice)
    End Sub

    ''' <summary>
    ''' Evaluates the scripted ConnectionString setting, so it can depend on the context, then
    ''' resolves the result for the provider. Passing OnSelectorChanged means a change in the
    ''' script's inputs raises DataSourceChanged.
    ''' </summary>
    Default Protected Overridable ReadOnly Property ConnectionString(ByVal provider As String, ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, ByVal settingPrefix As String) As String
        Get
            Dim connectString As String
            connectString = PortalScript.PortalScriptedValue.EvalToString(paneItem.Value(settingPrefix & "ConnectionString"), context, AddressOf OnSelectorChanged)
            connectString = PortalAppDB.GetConnectionString(connectString, provider)
            Return connectString
        End Get
    End Property

    ''' <summary>
    ''' Builds the admin fields for the link test and the scripted Filter, plus the
    ''' FilterOptimizeServerSide checkbox that BuildFromItem reads when includeServerOptimize is
    ''' set.
    ''' </summary>
    Public Overridable Sub AddFilterFieldList(ByVal fieldlist As System.Collections.IList, ByVal item As IPortalItem, ByVal context As PortalData.DataContext, ByVal includeServerOptimize As Boolean)

        PortalData.DataCollection.DataLinkTest.AdminFieldList(fieldlist, item, context)

        ' Filter By Column
        PortalData.DataCollection.CreateScriptableChoice(fieldlist, item, "Filter", PortalData.DataSourceSourceFilter, context, False, cybetec.PortalData.DataCollection.StockItems_Notset, False)

        If includeServerOptimize Then
            fieldlist.Add(New PortalFieldBoolean(item, "FilterOptimizeServerSide", "Combine the Filter and Data Link with the query", PortalData.DataSourceSourceFilterOptimize, False, False, True))
        End If
    End Sub

    ''' <summary>
    ''' Forwards any selector change as DataSourceChanged, keeping the original sender but dropping
    ''' the selector arguments.
    ''' </summary>
    Public Sub OnSelectorChanged(ByVal sender As Object, ByVal args As IPortalSelectable.SelectorChangedEventArgs) Implements IPortalItemRepository.OnSelectorChanged
        RaiseEvent DataSourceChanged(sender, System.EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Reached through WithEvents; because BuildSQLWhereExpressionFromContext replaces m_criteria
    ''' on each build, the handler always follows the latest link test.
    ''' </summary>
    Public Sub Criteria_SelectorChanged(ByVal sender As Object, ByVal args As IPortalSelectable.SelectorChangedEventArgs) Handles m_criteria.SelectorChanged
        OnSelectorChanged(sender, args)
    End Sub



    ''' <summary>
    ''' The result is True on every path. A failed BuildDataCollection shows up only as Source and
    ''' the saved context staying unchanged and no items being read, and filter or sort errors
    ''' surface through ReportError.
    ''' </summary>
    Public Overridable Function BuildFromItem(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal options As IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean Implements IPortalItemRepository.BuildFromItem
        Dim data As String
        Dim fixedFilter As String
        Dim sortOrder As String
        Dim filter As String
        Dim itemfilter As Boolean
        Dim sData As Boolean

        Me.DataItem = context.DataItem
        sortOrder = paneItem.value("Sort", Nothing)
        fixedFilter = ""
        filter = ""
        data = ""

        ' Items are filtered unless options carry the NoItems flag. With NoItems, no where text is
        ' built, the sort is dropped and m_criteria keeps its previous value.
        itemfilter = Not (Not options Is Nothing AndAlso (options.Flags And Cybetec.RepositoryBuildFlags.NoItems) <> 0)
        If itemfilter Then
            filter = Me.BuildSQLWhereExpressionFromContext(paneItem, context)
        Else
            sortOrder = ""
        End If

        ' FilterOptimizeServerSide defaults to True. In that case the where text is handed to
        ' BuildDataCollection to combine with its query; otherwise it is kept back and applied
        ' later as the DataView RowFilter.
        If paneItem.Value("FilterOptimizeServerSide", True) Then
            data = filter
        Else
            fixedFilter = filter
        End If

        sData = Me.BuildDataCollection(paneItem, context, options, data)
        ' Whatever text BuildDataCollection leaves in data replaces the client-side filter, so a
        ' subclass can hand part of the filter back for local evaluation.
        If data <> "" Then
            fixedFilter = data
        End If

        If sData Then
            Me.m_savedContext = context
            Me.Source = paneItem

            ' A view is created only when there is something to filter or sort; otherwise
            ' ReadItems falls back to raw table rows unless an earlier view is still set.
            If fixedFilter <> "" Or sortOrder <> "" Then
                Try
                    Me.m_dataView = New System.Data.DataView(Me.Table)
                    If fixedFilter <> "" Then
                        Cybetec.PortalTrace.Current.Trace(PortalTrace.TraceTypeDatabase, "Filter", "Text", fixedFilter)
                        Me.m_dataView.RowFilter = fixedFilter
                    End If
                    If sortOrder <> "" Then
                        Cybetec.PortalTrace.Current.Trace(PortalTrace.TraceTypeDatabase, "Sort", "Text", sortOrder)
                        Me.m_dataView.Sort = sortOrder
                    End If
                Catch ex As Exception
                    RaiseEvent ReportError(Me, New cybetec.PortalItemErrorEventArgs("Notice_FilterError", paneItem, ex))
                    ' Dropping the view makes ReadItems read every table row, unfiltered and
                    ' unsorted, rather than fail the build.
                    Me.m_dataView = Nothing
                End Try
            End If

            Dim m_keysText As String
            m_keysText = paneItem.value("Key")
            If m_keysText = "" Then
                Me.m_primaryKeys = Nothing
            Else
                ' Split on commas with no trimming, so "ID, Code" yields " Code", which
                ' GenerateItemID skips unless a column has that exact name.
                Me.m_primaryKeys = m_keysText.Split(",")
            End If

            ' ReadItems appends to the existing item list; it does not clear items from an earlier
            ' build.
            Me.ReadItems()

        End If

        Return True

    End Function

    ''' <summary>
    ''' Link test from the most recent build. AttachItem and PrepNewItem use it to stamp link values
    ''' onto items, and its selector changes are forwarded as DataSourceChanged.
    ''' </summary>
    Private WithEvents m_criteria As PortalData.DataCollection.DataLinkTest = Nothing

    ''' <summary>
    ''' Combines the evaluated Filter setting with the SQL criteria of a fresh link test for the
    ''' context; either part may be empty, and an empty result means no filtering.
    ''' </summary>
    Private Function BuildSQLWhereExpressionFromContext(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext) As String
        Dim filterText As System.Text.StringBuilder = New System.Text.StringBuilder
        Dim criteriaText As String

        filterText.Append(PortalScript.PortalScriptedValue.EvalToString(paneItem.Value("Filter"), context, AddressOf OnSelectorChanged))

        Me.m_criteria = New cybetec.PortalData.DataCollection.DataLinkTest(context)
        ' Records whether the link test found valid IDs, so callers can tell an empty result from
        ' a broken link.
        Me.ValidDataLink = m_criteria.ValidIDs

        criteriaText = m_criteria.SQLCriteria
        If criteriaText.Length > 0 Then
            ' Each part is wrapped in parentheses before joining. For example, "Status='A'" and "ParentID=5" give
            ' "(Status='A') AND (ParentID=5)".
            If filterText.Length > 0 Then
                filterText.Insert(0, "(")
                filterText.Append(") AND (")
                filterText.Append(criteriaText)
                filterText.Append(")")
            Else
                filterText.Append(criteriaText)
            End If
        End If

        Return filterText.ToString
    End Function


#End Region

#Region "Collection Interface"

    ''' <summary>
    ''' The collection members below all delegate to m_itemList, so they reflect filtering and
    ''' detaching but not rows added to the table directly.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me.m_itemList.GetEnumerator
    End Function

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me.m_itemList.SyncRoot
        End Get
    End Property

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        Me.m_itemList.CopyTo(array, index)
    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return Me.m_itemList.IsSynchronized
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return Me.m_itemList.Count
        End Get
    End Property

    ''' <summary>
    ''' The new item has no row until SaveItem creates one. It inherits CreateColsIfMissing, and it
    ''' is attached immediately, so it already counts in the list and raises ItemAdded.
    ''' </summary>
    Public Function CreateItem(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.CreateItem
        Dim item As New cybetec.PortalItemDataset(Me)

        item.m_itemSettings.CreateColsIfMissing = Me.CreateColsIfMissing

        Call Me.AttachItem(item)
        Return item
    End Function

    Public Sub Add(ByVal _item As IPortalItem) Implements IPortalItemRepository.Add
        Me.AttachItem(_item)
    End Sub

    ''' <summary>
    ''' Link values are assigned before the item is listed, so ItemAdded handlers already see the
    ''' link columns filled. Unlike ReadItems, this does not add the item to m_collection.
    ''' </summary>
    Public Sub AttachItem(ByVal _item As IPortalItem) Implements IPortalItemRepository.AttachItem
        If m_criteria IsNot Nothing Then
            m_criteria.AssignLinkValues(_item)
        End If
        Me.m_itemList.Add(_item)
        _item.Repository = Me
        RaiseEvent ItemAdded(Me, New PortalItemEventArgs(_item))
    End Sub

    ''' <summary>
    ''' Applies the current link values without listing or attaching the item.
    ''' </summary>
    Public Overridable Sub PrepNewItem(ByVal item As IPortalItem) Implements IPortalItemRepository.PrepNewItem
        If m_criteria IsNot Nothing Then
            m_criteria.AssignLinkValues(item)
        End If
    End Sub

    ''' <summary>
    ''' Takes the item out of the repository in a fixed order. Ownership is cleared first. If the
    ''' item was saved, its row is deleted and the deletion saved. Then it leaves the list and its
    ''' parent, and ItemDeleted is raised last.
    ''' </summary>
    Public Sub DetachItem(ByVal _item As IPortalItem) Implements IPortalItemRepository.DetachItem
        Dim rows As System.Data.DataRowCollection
        Dim parentitem As IPortalItem
        Dim parentds As PortalItemDataset

        'Dissociate the item from this repository
        _item.Repository = Nothing

        'if the item has actually been saved, it is marked as deleted
        If _item.ItemID <> -4 Then
            'detach the item from the data source
            rows = Me.m_items.Rows
            SyncLock rows
                If TypeOf _item Is PortalItemDataset Then
                    parentds = _item
                    If Not parentds.m_itemSettings.Row Is Nothing Then
                        ' In ADO.NET, deleting a row that was only added removes it at once;
                        ' otherwise the row is marked Deleted so the following save can remove it
                        ' at the source.
                        parentds.m_itemSettings.Row.Delete()
                    End If
                End If
            End SyncLock

            'save the detached item
            Me.SaveItem(_item)
        End If

        Me.m_itemList.Remove(_item)

        'Remove the item from the containment hierarchy
        parentitem = _item.ItemParent
        If Not parentitem Is Nothing Then
            parentitem.DetachChild(_item)
        End If

        'raise the item delete event
        RaiseEvent ItemDeleted(Me, New PortalItemEventArgs(_item))
    End Sub


    ''' <summary>
    ''' Returns Success only when SaveDataCollection returns True and the item is not Nothing. False
    ''' results, exceptions and a Nothing item all return Failure; exceptions are also reported
    ''' through OnError and the item's SaveError.
    ''' </summary>
    Public Function SaveItem(ByVal _item As IPortalItem) As IPortalItemRepository.SaveResults Implements IPortalItemRepository.SaveItem
        Dim result As Boolean
        Dim item As PortalItemDataset
        Dim parentItem As PortalItemDataset

        Try
            SyncLock Me.m_items.Rows.SyncRoot
                If TypeOf _item Is PortalItemDataset Then
                    item = _item

                    ' A new item gets a row from the table's schema, its pending settings are
                    ' copied into it, and only then is the row added, so the table never holds a
                    ' half-filled row.
                    If item.m_itemSettings.Row Is Nothing Then
                        'create a new data row and set the reference to it
                        item.m_itemSettings.Row = Me.m_items.NewRow

                        '  join the row to the data table
                        item.m_itemSettings.MoveSettingsToRow()
                        Me.m_items.Rows.Add(item.m_itemSettings.Row)
                    End If
                End If
            End SyncLock

            ' actually save the data collection ... overridable 
            result = Me.SaveDataCollection(Me.Source, _item, m_savedContext)

            If result And Not _item Is Nothing Then
                ' The ID is computed after the save from the row's key columns, replacing the -4
                ' marker. GenerateItemID may fall back to the counter if the keys are empty or not
                ' numeric.
                If _item.ItemID = -4 Then
                    'update the item ID
                    parentItem = _item
                    _item.ItemID = GenerateItemID(parentItem.m_itemSettings.Row, m_primaryKeys)
                End If
                Return Cybetec.IPortalItemRepository.SaveResults.Success
            End If

        Catch ex As Exception
            Me.OnError(New PortalItemErrorEventArgs("Notice_WriteError", _item, ex))
            If Not _item Is Nothing Then
                _item.SaveError(ex)
            End If
        End Try

        Return Cybetec.IPortalItemRepository.SaveResults.Failure
    End Function

    ''' <summary>
    ''' Empty hooks that subclasses can override to batch several SaveItem calls.
    ''' </summary>
    Public Overridable Sub BeginMultipleSave() Implements cybetec.IPortalItemRepository.BeginMultipleSave
    End Sub

    Public Overridable Sub EndMultipleSave() Implements cybetec.IPortalItemRepository.EndMultipleSave
    End Sub


    ''' <summary>
    ''' Setting renames the given item and attaches it; getting searches by name and returns Nothing
    ''' when absent.
    ''' </summary>
    Public Property ItemByName(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.ItemByName
        Set(ByVal Value As IPortalItem)
            Value.ItemName = Name
            Call Me.AttachItem(Value)
        End Set
        Get
            Return Me.GetItem(Name)
        End Get
    End Property

    Public ReadOnly Property ItemByID(ByVal ID As Integer) As IPortalItem Implements IPortalItemRepository.ItemByID
        Get
            Return Me.GetItem(ID)
        End Get
    End Property

    ''' <summary>
    ''' Linear search comparing row references, so it finds only an item wrapping that exact DataRow
    ''' object, not one with equal values.
    ''' </summary>
    Public ReadOnly Property ItemByRow(ByVal Row As System.Data.DataRow) As IPortalItem
        Get
            Dim item As IPortalItem
            Dim settings As PortalItemDataset.PortalItemSettingsDataset

            For Each item In Me.m_itemList
                If TypeOf item.ItemSettings Is PortalItemDataset.PortalItemSettingsDataset Then
                    settings = item.ItemSettings
                    If settings.Row Is Row Then
                        Return item
                    End If
                End If
            Next
            Return Nothing
        End Get
    End Property

    Protected m_lastTempID As Integer = -5
    ''' <summary>
    ''' Starts at -5 and decrements first, so the first call returns -6, then -7, and so on;
    ''' temporary IDs never reach -4.
    ''' </summary>
    Public Function AllocateTempID() As Integer Implements IPortalItemRepository.AllocateTempID
        Me.m_lastTempID -= 1
        Return Me.m_lastTempID
    End Function

    Public ReadOnly Property Item(ByVal Index As Integer) As IPortalItem Implements IPortalItemRepository.Item
        Get
            Return Me.m_itemList.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns the first match in list order. The loop variable is typed PortalItemDataset, so
    ''' every listed item must be one.
    ''' </summary>
    Public Function GetItem(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.GetItem
        Dim item As PortalItemDataset
        For Each item In Me
            If item.ItemName = Name Then
                Return item
            End If
        Next item
        Return Nothing
    End Function

    Public Function GetItem(ByVal ID As Integer) As IPortalItem
        Dim item As PortalItemDataset
        For Each item In Me
            If item.ItemID = ID Then
                Return item
            End If
        Next item
        Return Nothing
    End Function

    ''' <summary>
    ''' Joins key values with ":". With keys {"Region","Num"} and values 3 and 17 the text is
    ''' "3:17", which is not numeric, so the counter is used; a single key holding 42 gives "42".
    ''' Keys that are empty or absent from the table are skipped, and an empty or non-numeric result
    ''' returns the next counter value, starting at "1" after ReadItems resets it.
    ''' </summary>
    Protected Function GenerateItemID(ByVal row As System.Data.DataRow, ByVal keys As String()) As String
        Dim keyBuilder As New System.Text.StringBuilder
        Dim keyText As String
        Dim Key As String

        If Not keys Is Nothing Then
            ' get the keys as specified
            For Each Key In keys
                If Key <> "" AndAlso row.Table.Columns.Contains(Key) Then
                    If keyBuilder.Length > 0 Then
                        keyBuilder.Append(":")
                    End If
                    keyBuilder.Append(row.Item(Key).ToString)
                End If
            Next
        Else
            ' get the actual primary key elements
            For Each column As System.Data.DataColumn In Me.m_items.PrimaryKey
                If keyBuilder.Length > 0 Then
                    keyBuilder.Append(":")
                End If
                keyBuilder.Append(row.Item(Me.m_items.Columns.IndexOf(column)).ToString)
            Next
        End If

        keyText = keyBuilder.ToString
        If keyBuilder.Length = 0 OrElse Not IsNumeric(keyText) Then
            Me.m_primaryKeyCount += 1
            Return (Me.m_primaryKeyCount).ToString
        End If
        Return keyText

    End Function

    Public Overridable Sub ReadItems()
        Dim row As System.Data.DataRow
        Dim i As Integer = 1
        Dim newitem As PortalItemDataset
        Dim createIfMissing As Boolean
        Dim maxrowcount As Integer

        ' Reads from Source, so BuildFromItem must have set Source first; any nonzero value of the
        ' boolean setting enables column creation on every item read.
        createIfMissing = (Me.Source.ItemSettings.GetBooleanSetting("XMLCreateIfMissing", False) <> 0)
        Me.m_primaryKeyCount = 0

        If Not Me.m_items Is Nothing Then
            Dim curID As Integer = -1

            SyncLock Me.m_items.Rows.SyncRoot

                If Me.m_dataView Is Nothing Then
                    maxrowcount = Me.m_items.Rows.Count
                Else
                    ' With a view, only the rows passing the filter are read, in the view's sort
                    ' order.
                    maxrowcount = Me.m_dataView.Count
                End If

                For i = 0 To maxrowcount - 1
                    'get the next row to process
                    If Me.m_dataView Is Nothing Then
                        row = Me.m_items.Rows(i)
                    Else
                        row = Me.m_dataView(i).Row
                    End If


                    'generate the item and create a wrapper for it...
                    newitem = New PortalItemDataset(Me)
                    ' The owner is set explicitly and the row is bound before the ID is generated,
                    ' since GenerateItemID reads the bound row's key columns.
                    newitem.Repository = Me
                    newitem.m_itemSettings.Row = row
                    newitem.m_itemSettings.CreateColsIfMissing = createIfMissing

                    newitem.ItemID = Me.GenerateItemID(row, m_primaryKeys)
                    Me.m_collection.AttachChild(newitem)
                    Me.m_itemList.Add(newitem)
                Next

            End SyncLock

        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing on every call; references are not supported by this repository.
    ''' </summary>
    Public Function BuildRef(ByVal ID As Integer, ByVal context As PortalData.DataContext) As String Implements IPortalItemRepository.BuildRef
        'not implimented for dataset repository
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for every reference, matching BuildRef.
    ''' </summary>
    Public Function ResolveRef(ByVal Ref As String, ByVal context As PortalData.DataContext) As IPortalItem Implements IPortalItemRepository.ResolveRef
        'not implimented for dataset repository
        Return Nothing
    End Function

    ''' <summary>
    ''' Traces the formatted notice only when there is one, but raises ReportError in every case.
    ''' </summary>
    Public Sub OnError(ByVal e As PortalItemErrorEventArgs)
        If Not e.Notice Is Nothing Then
            PortalTrace.Current.Trace(PortalTrace.TraceTypeError, e.Notice.Format(e.Item), e.Notice)
        End If
        RaiseEvent ReportError(Me, e)
    End Sub


#End Region

End Class
