' Keeps an in-memory list of portal items and exposes it through the repository and collection
' interfaces. BuildFromItem loads configuration from a pane item: the primary-key setting name,
' the active children of its "Collection" sub-item that pass the link criteria, an optional sort,
' and the parsed setting and type lists. AttachItem numbers items in sequence, while PrepNewItem
' assigns link values and primary keys, which BuildFromItem has already advanced past existing
' keys. SaveItem and a nesting counter let BeginMultipleSave and EndMultipleSave batch work into
' one SaveItems call, and SaveItems is empty and Overridable here.
Option Explicit On
Option Strict Off

Imports System.Globalization

Public MustInherit Class PortalItemRepositoryBase
    Implements IPortalItemRepository, IPortalItemRepositoryTyped, ICloneable

#Region "Variables"

    ''' <summary>
    ''' Items visible through this repository; enumeration, Count, indexing, the name and ID lookups
    ''' and Filter all work on this list.
    ''' </summary>
    Public m_itemList As List(Of IPortalItem)
    ''' <summary>
    ''' Next ItemID handed out by AttachItem, starting at 1; it stays positive and apart from the
    ''' negative temporary IDs from AllocateTempID.
    ''' </summary>
    Public m_nextID As Integer
    Public m_nextKey As Integer
    ''' <summary>
    ''' Setting names parsed from the pane's "SettingList" by BuildFromItem, filled together with
    ''' m_settingTypesList.
    ''' </summary>
    Public m_settingsList As ArrayList
    Public m_settingTypesList As ArrayList
    ''' <summary>
    ''' Item holding the collection's settings; an empty PortalItemSimple until BuildFromItem
    ''' replaces it with the pane's "Collection" sub-item, which may be Nothing.
    ''' </summary>
    Public m_collection As IPortalItem
    ''' <summary>
    ''' Name of the setting that holds each item's integer primary key; Nothing or empty means no
    ''' keys are read or assigned.
    ''' </summary>
    Public m_primaryKey As String

#End Region '+ Variables

#Region "Interface IPortalItemRepository"

#Region "- Events"

    Public Event ItemAdded As IPortalItemRepository.ItemAddedEventHandler Implements IPortalItemRepository.ItemAdded
    Public Event ItemDeleted As IPortalItemRepository.ItemDeletedEventHandler Implements IPortalItemRepository.ItemDeleted
    Public Event ReportError As IPortalItemRepository.ReportErrorEventHandler Implements IPortalItemRepository.ReportError
    Public Event DataSourceChanged As IPortalItemRepository.DataSourceChangedEventHandler Implements IPortalItemRepository.DataSourceChanged
    Public MustOverride Function Clone() As Object Implements ICloneable.Clone

#End Region '- Events

#Region "- Properties"
    Private m_name As String
    Public Property Name() As String Implements IPortalItemRepository.Name
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    Private m_attributes As New List(Of PortalItemRepositoryAttribute)
    Public ReadOnly Property Attributes() As List(Of PortalItemRepositoryAttribute) Implements IPortalItemRepository.Attributes
        Get
            Return m_attributes
        End Get
    End Property

    Private m_relatedRepositories As New IPortalItemRepository.RepositoryCollection
    Public ReadOnly Property RelatedRepositories() As IPortalItemRepository.RepositoryCollection Implements IPortalItemRepository.RelatedRepositories
        Get
            Return m_relatedRepositories
        End Get
    End Property

    Public Sub New()
        m_itemList = New List(Of IPortalItem)
        m_nextID = 1
        m_nextKey = 1
        m_settingsList = New ArrayList()
        m_settingTypesList = New ArrayList()
        m_collection = New PortalItemSimple(Me)
        m_primaryKey = Nothing
    End Sub

    Public Sub New(ByVal SiteInfo As PortalSites.SiteInfo)
        Me.New()
        Me.SiteInfo = SiteInfo
    End Sub

    ''' <summary>
    ''' The item list is copied into a new list, so adding or removing items on the copy leaves the
    ''' source list untouched. The setting lists, related repositories and source item are shared
    ''' references. The name, criteria, collection, primary-key name and NextPrimaryKey keep the
    ''' fresh values from New().
    ''' </summary>
    Public Sub New(ByVal clone As PortalItemRepositoryBase)
        Me.New()

        Me.m_siteInfo = clone.m_siteInfo
        Me.m_itemList = New List(Of IPortalItem)(clone.m_itemList)
        Me.m_nextID = clone.m_nextID
        Me.m_settingsList = clone.m_settingsList
        Me.m_settingTypesList = clone.m_settingTypesList
        Me.m_defaultCulture = clone.m_defaultCulture
        Me.m_inMultipleSaveCounter = clone.m_inMultipleSaveCounter
        Me.m_lastTempID = clone.m_lastTempID
        Me.m_relatedRepositories = clone.m_relatedRepositories
        Me.m_sourceItem = clone.m_sourceItem
    End Sub

    ''' <summary>
    ''' Traces only when a notice is attached, formatting it with the item; ReportError is raised in
    ''' every case.
    ''' </summary>
    Public Sub OnError(ByVal e As PortalItemErrorEventArgs)
        If Not e.Notice Is Nothing Then
            PortalTrace.Current.Trace(PortalTrace.TraceTypeError, e.Notice.Format(e.Item), e.Notice)
        End If
        RaiseEvent ReportError(Me, e)
    End Sub

    '- Default culture used for translated settings
    Private m_defaultCulture As System.Globalization.CultureInfo = CultureInfo.InvariantCulture
    Public Property DefaultCulture() As System.Globalization.CultureInfo Implements IPortalItemRepository.DefaultCulture
        Get
            Return m_defaultCulture
        End Get
        Set(ByVal Value As System.Globalization.CultureInfo)
            m_defaultCulture = Value
        End Set
    End Property

    '- site info
    Private m_siteInfo As PortalSites.SiteInfo
    Public Property SiteInfo() As PortalSites.SiteInfo Implements IPortalItemRepository.SiteInfo
        Get
            Return m_siteInfo
        End Get
        Set(ByVal Value As PortalSites.SiteInfo)
            m_siteInfo = Value
        End Set
    End Property

    '- primary key field for linked collection
    Public Overridable Property PrimaryKey() As String
        Get
            Return m_primaryKey
        End Get
        Set(ByVal Value As String)
            m_primaryKey = Value
        End Set
    End Property

    '- attribute used to recad/store next primary key value
    Public Overridable Property NextPrimaryKey() As Integer
        Get
            Return m_nextKey
        End Get
        Set(ByVal Value As Integer)
            m_nextKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads and increments inside one lock so concurrent calls get distinct values; with
    ''' NextPrimaryKey at 7 this returns 7 and leaves 8.
    ''' </summary>
    Public Function AllocateNextPrimaryKey() As Integer
        Dim nextKey As Integer
        SyncLock Me
            nextKey = Me.NextPrimaryKey
            Me.NextPrimaryKey += 1  'increment key
            Return nextKey
        End SyncLock
    End Function

    '- list of common settings
    Public Overridable ReadOnly Property GetCommonSettings() As IList Implements IPortalItemRepository.GetCommonSettings
        Get
            Return m_settingsList
        End Get
    End Property

    Public ReadOnly Property GetCommonTypes() As IList Implements IPortalItemRepositoryTyped.GetCommonTypes
        Get
            Return m_settingTypesList
        End Get
    End Property

    '- if criteria selector changed
    Public Overridable Sub OnSelectorChanged(ByVal sender As Object, ByVal args As IPortalSelectable.SelectorChangedEventArgs) Implements IPortalItemRepository.OnSelectorChanged
        ' Every selector change is passed on as DataSourceChanged with the original sender and
        ' empty arguments.
        RaiseEvent DataSourceChanged(sender, EventArgs.Empty)
    End Sub

    '- criteria used for collection of items
    Private WithEvents m_criteria As PortalData.DataCollection.DataLinkTest = Nothing
    Public Property Criteria() As PortalData.DataCollection.DataLinkTest
        Get
            Return m_criteria
        End Get
        Set(ByVal Value As PortalData.DataCollection.DataLinkTest)
            ' m_criteria is WithEvents, so assigning here moves the SelectorChanged handler to the
            ' new object.
            m_criteria = Value
        End Set
    End Property

    Private Sub Criteria_SelectorChanged(ByVal sender As Object, ByVal args As IPortalSelectable.SelectorChangedEventArgs) Handles m_criteria.SelectorChanged
        OnSelectorChanged(sender, args)
    End Sub

    '- settings defining collection of items
    Public Overridable ReadOnly Property Collection() As IPortalItem Implements IPortalItemRepository.Collection
        Get
            Return m_collection
        End Get
    End Property

    Public Overridable Function GetAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal getOnly As Boolean = False) As IList Implements IPortalItemRepository.GetAdminFieldList
        ' Admin fields come in a fixed order: the setting list, a primary-key choice, the
        ' link-criteria fields, then the sort option.
        Dim fieldList As New ArrayList()
        fieldList.Add(New PortalField(item, "SettingList", PortalData.DataSourceSchemaFieldList, -1, False, True))
        PortalData.DataCollection.CreateFieldSettingChoice(fieldList, item, "PrimaryKey", PortalData.DataSourceSchemaPrimaryKey, context, False, False, False, True, True, True)
        PortalData.DataCollection.DataLinkTest.AdminFieldList(fieldList, item, context)
        fieldList.Add(New PortalField(item, "Sort", PortalData.DataSourceOptionsSort, -1, False, False))
        Return fieldList
    End Function

    '- source item (viewing collection)
    Private m_sourceItem As IPortalItem = Nothing
    Public Property Source() As IPortalItem Implements IPortalItemRepository.Source
        Get
            Return m_sourceItem
        End Get
        Set(ByVal Value As IPortalItem)
            m_sourceItem = Value
        End Set
    End Property

    '- (re)build collection from items in item
    Public Overridable Function BuildFromItem(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal options As IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean Implements IPortalItemRepository.BuildFromItem

        ' Read first because the child loop below uses it to advance NextPrimaryKey.
        Me.PrimaryKey = paneItem.Value("PrimaryKey")

        Dim item As IPortalItem = PortalItemHelper.GetSubItem(paneItem, "Collection", True, Nothing, Nothing)
        ' The collection and item list are reset before the Nothing check. A pane without a
        ' "Collection" sub-item therefore leaves the repository empty, while the setting lists
        ' below are still rebuilt.
        Me.m_collection = item
        Me.m_itemList.Clear()
        ' When the sub-item exists, criteria are recreated for this context, and the property
        ' assignment rewires SelectorChanged before every active child is scanned.
        If Not item Is Nothing Then

            '- reset criteria
            Me.Criteria = New PortalData.DataCollection.DataLinkTest(context)
            Dim child As IPortalItem
            For Each child In item.Children(PortalItemState.Active)
                ' The key scan covers every active child, including ones the criteria reject, so
                ' new keys skip those too. NextPrimaryKey only grows: from 1, with children keyed
                ' 3 and 9, it ends at 10. Children without the setting read as -1 and change
                ' nothing.
                If Not child Is Nothing AndAlso Not Me.PrimaryKey Is Nothing AndAlso Me.PrimaryKey <> "" Then
                    Dim itemPrimaryKey As Integer = -1
                    itemPrimaryKey = child.ItemSettings.GetIntSetting(Me.PrimaryKey, -1)
                    If (itemPrimaryKey >= Me.NextPrimaryKey) Then
                        Me.NextPrimaryKey = itemPrimaryKey + 1
                    End If
                End If
                If (Me.m_criteria.Test(child)) Then
                    ' Matching children are listed as PortalItemDelta wrappers, whose Save merges
                    ' settings into the child, rather than as the children themselves.
                    Dim newitem As New PortalItemDelta(child)
                    m_itemList.Add(newitem)
                End If
            Next

            '- sort list
            Dim sort As String = paneItem.Value("Sort", Nothing)
            ' A Nothing or empty sort value skips sorting, since VB string comparison treats
            ' Nothing as an empty string.
            If sort <> "" Then
                Me.m_itemList.Sort(New PortalItemSorter(sort, 1))
            End If
        End If

        '- setting list
        Me.m_settingsList.Clear()
        ' Both lists are cleared and refilled together on every rebuild, whether or not a
        ' collection was found.
        Me.m_settingTypesList.Clear()
        PortalData.DataCollection.ParseSettingTypesList(paneItem.Value("SettingList"), Me.m_settingsList, Me.m_settingTypesList)

        Return True
    End Function

#End Region '- Properties

#Region "- Item collection"

    '- iterator
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        ' Hands out the live List enumerator; changing the item list during a For Each over the
        ' repository makes the enumerator throw.
        Return Me.m_itemList.GetEnumerator()
    End Function

    '- sync root
    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return m_itemList
        End Get
    End Property

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ICollection.CopyTo
        Dim i As Integer
        For i = 0 To Me.m_itemList.Count - 1
            array(index + i) = Me.m_itemList(i)
        Next i
    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            ' Reports False even though SyncRoot is the item list; callers needing thread safety
            ' must lock SyncRoot themselves.
            Return False
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Return Me.m_itemList.Count
        End Get
    End Property

    '- create new temporary item
    Public Overridable Function CreateItem(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.CreateItem
        ' The new item is bound, named and attached, which gives it the next ID and raises
        ' ItemAdded. Link values and a primary key come only from a separate PrepNewItem call.
        Dim newItem As New PortalItemSimple(Me)
        newItem.ItemName = Name
        Me.AttachItem(newItem)
        Return newItem
    End Function

    '- attach new temporary item
    Public Overloads Sub Add(ByVal _item As IPortalItem) Implements IPortalItemRepository.Add
        Me.AttachItem(_item)
    End Sub

    Public Overridable Sub AttachItem(ByVal _item As IPortalItem) Implements IPortalItemRepository.AttachItem
        ' Appends, numbers and binds the item before raising ItemAdded, so handlers see its final
        ' ID; with m_nextID at 4 the item gets 4 and the next attach gets 5.
        Me.m_itemList.Add(_item)
        _item.ItemID = Me.m_nextID
        Me.m_nextID += 1
        _item.Repository = Me
        RaiseEvent ItemAdded(Me, New PortalItemEventArgs(_item))
    End Sub

    '- post-create event
    Public Overridable Sub PrepNewItem(ByVal item As IPortalItem) Implements IPortalItemRepository.PrepNewItem
        ' Link values from the current criteria come first, then a fresh primary key when a key
        ' setting name is configured.
        If (Me.Criteria IsNot Nothing) Then
            Me.Criteria.AssignLinkValues(item)
        End If
        '- assign primary key
        If (Not Me.m_primaryKey Is Nothing AndAlso Me.m_primaryKey <> "") Then
            item.ItemSettings.SetSetting(Me.m_primaryKey, Me.AllocateNextPrimaryKey())
        End If
    End Sub

    '- remove item (and children)
    Public Overridable Sub DetachItem(ByVal _item As IPortalItem) Implements IPortalItemRepository.DetachItem
        Dim parent As IPortalItem
        ' The bracket makes any SaveItem call inside skip saving. EndMultipleSave in Finally
        ' lowers the counter and saves once it reaches zero, even when an exception is thrown.
        Try
            Me.BeginMultipleSave()
            Me.m_itemList.Remove(_item)
            ' An item that exists only as a byproduct of inheritance, whose parent is not already
            ' RemovedInherited, is kept as a saved RemovedInherited marker. Any other item loses
            ' its repository and is detached from its parent.
            If (_item.ItemParent Is Nothing OrElse _item.ItemParent.ItemState <> PortalItemState.RemovedInherited) AndAlso PortalItemHelper.IsChildItemByproductOfInheritance(_item) Then
                'create 'mark deleted' branch renaming
                If _item.ItemState <> PortalItemState.RemovedInherited Then
                    _item.ItemState = PortalItemState.RemovedInherited
                    Me.SaveItem(_item)
                End If
            Else
                _item.Repository = Nothing
                parent = _item.ItemParent
                If Not parent Is Nothing Then
                    parent.DetachChild(_item)
                End If
            End If
        Finally
            Me.EndMultipleSave()
        End Try
        ' Raised after the save bracket closes, and only if no exception escaped.
        RaiseEvent ItemDeleted(Me, New PortalItemEventArgs(_item))
    End Sub

    '- filter list by filter
    Public Sub Filter(ByVal filter As PortalData.DataCollection.DataLinkTest) Implements IPortalItemRepository.Filter
        Dim i As Integer
        ' i starts at 0 and advances only when an item is kept, so the item shifting into a
        ' removed slot is still tested. For A, B, C with B failing, C moves to index 1 and is
        ' checked next.
        While i < Me.m_itemList.Count
            If (Not filter.Test(m_itemList(i))) Then
                m_itemList.RemoveAt(i)
            Else
                i += 1
            End If
        End While
    End Sub

    '- get item by name
    Public Property ItemByName(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.ItemByName
        Get
            Return GetItem(Name)
        End Get
        Set(ByVal Value As IPortalItem)
            ' The item is renamed to the index name and attached as a new entry; an existing item
            ' of that name is not replaced.
            Value.ItemName = Name
            AttachItem(Value)
        End Set
    End Property

    '- get item by ID
    Public ReadOnly Property ItemByID(ByVal ID As Integer) As IPortalItem Implements IPortalItemRepository.ItemByID
        Get
            Return GetItem(ID)
        End Get
    End Property

    ''' <summary>
    ''' Temporary IDs count down from -5: the first call returns -6, the next -7.
    ''' </summary>
    Protected m_lastTempID As Integer = -5
    Public Function AllocateTempID() As Integer Implements IPortalItemRepository.AllocateTempID
        Me.m_lastTempID -= 1
        Return Me.m_lastTempID
    End Function

    '- get item by index
    Public ReadOnly Property Item(ByVal Index As Integer) As IPortalItem Implements IPortalItemRepository.Item
        Get
            Return Me.m_itemList(Index)
        End Get
    End Property

    '- helper for lookup by name
    Public Function GetItem(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.GetItem
        Dim item As PortalItemSimple
        ' Linear scan in list order; the first exact name match wins, and the result is Nothing
        ' when none matches.
        For Each item In Me
            If (item.ItemName = Name) Then Return item
        Next item
        Return Nothing
    End Function

    '- helper for lookup by id
    Public Function GetItem(ByVal ID As Integer) As IPortalItem
        Dim item As IPortalItem
        For Each item In Me
            If (item.ItemID = ID) Then Return item
        Next item
        Return Nothing
    End Function

#End Region '- Item collection

#Region "- Item updates"

    '- save all items
    Public Overridable Sub SaveItems()
    End Sub

    ''' <summary>
    ''' Nesting depth of BeginMultipleSave calls. Begin, Begin, End leaves 1 and saves nothing; the
    ''' second End reaches 0 and calls SaveItems once.
    ''' </summary>
    Protected m_inMultipleSaveCounter As Integer = 0
    Public Overridable Function SaveItem(ByVal _item As IPortalItem) As IPortalItemRepository.SaveResults Implements IPortalItemRepository.SaveItem
        ' Outside a batch this saves all items; inside one it does nothing, and both cases report
        ' Success.
        If (Me.m_inMultipleSaveCounter <= 0) Then
            Me.SaveItems()
        End If
        Return IPortalItemRepository.SaveResults.Success
    End Function

    '- set flag to delay save activities (during multiple deletions)
    Public Overridable Sub BeginMultipleSave() Implements IPortalItemRepository.BeginMultipleSave
        Me.m_inMultipleSaveCounter += 1
    End Sub

    '- finish save and save now
    Public Overridable Sub EndMultipleSave() Implements IPortalItemRepository.EndMultipleSave
        Me.m_inMultipleSaveCounter -= 1
        If Me.m_inMultipleSaveCounter <= 0 Then
            Me.SaveItems()
        End If
    End Sub

    ''' <summary>
    ''' No reference format exists here, so both BuildRef and ResolveRef yield Nothing unless
    ''' overridden.
    ''' </summary>
    Public Overridable Function BuildRef(ByVal ID As Integer, ByVal context As PortalData.DataContext) As String Implements IPortalItemRepository.BuildRef
        Return Nothing
    End Function

    Public Overridable Function ResolveRef(ByVal Ref As String, ByVal context As PortalData.DataContext) As IPortalItem Implements IPortalItemRepository.ResolveRef
        Return Nothing
    End Function

    '- helper to format names for unique name determination
    Private Sub GetNameIndexPair(ByVal nameindex As String, ByRef name As String, ByRef index As Integer)
        ' Splits off a positive index after the last underscore. "Menu_3" gives Menu and 3.
        ' "Menu_x" gives itself and 0, since Val reads no digits. "_5" gives itself and 0, since
        ' the underscore sits at position 0. An empty name gives Item and 0.
        If nameindex = "" Then
            name = "Item"
            index = 0
        Else
            Dim pos As Integer = nameindex.LastIndexOf("_"c)
            index = 0
            If pos > 0 Then
                Dim str As String = nameindex.Substring(pos + 1)
                If str.Length > 0 Then
                    index = CInt(Val(str))
                    If index > 0 Then
                        name = nameindex.Substring(0, pos)
                        Return
                    End If
                End If
            End If
            name = nameindex
        End If
    End Sub

    '- derive unique name
    Public Function GetUniqueName(ByVal item As IPortalItem, ByVal name As String) As String
        ' A name the item already has is returned unchanged, even if another item shares it.
        If (item.ItemName = name) Then Return name
        '- determine unique name
        Dim otherItem As IPortalItem
        Dim maxIndex As Integer
        Dim namePrefix As String = Nothing
        Dim i As Integer
        Dim nameMatch As Boolean
        maxIndex = 0
        nameMatch = False
        GetNameIndexPair(name, namePrefix, i)
        Dim ti As Integer
        Dim otherPrefix As String
        ' Other items are checked for an exact match, and the highest index among names with the
        ' same prefix is kept; StartsWith only skips clear non-matches before the exact prefix
        ' comparison.
        For Each otherItem In Me
            If (Not otherItem Is item) Then
                If (otherItem.ItemName = name) Then
                    nameMatch = True
                End If
                If (otherItem.ItemName.StartsWith(namePrefix)) Then
                    otherPrefix = Nothing
                    GetNameIndexPair(otherItem.ItemName, otherPrefix, ti)
                    If (otherPrefix = namePrefix) Then
                        If (ti > maxIndex) Then maxIndex = ti
                    End If
                End If
            End If
        Next otherItem
        ' A suffix is added only on an exact collision. With Menu and Menu_2 present, Menu gives
        ' Menu_3, while Menu_5 comes back as is when no item has that exact name.
        If (nameMatch) Then
            Return namePrefix & "_" & (maxIndex + 1).ToString
        Else
            Return name
        End If
    End Function

#End Region '- Item updates

#End Region

End Class
