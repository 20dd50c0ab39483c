''' <summary>
''' Loads a set of file-backed portal items into memory and exposes them through the repository
''' interface. BuildFromItem asks the derived class's GetFileInfos for file entries, wraps each in a
''' PortalItemFile, keeps those that pass a fresh criteria test, and records them both as children
''' of m_collection and in m_itemList. m_itemList backs enumeration, counting, lookup by name or ID
''' and filtering, while AttachItem and DetachItem keep it in step with the ItemAdded and
''' ItemDeleted events. Derived classes supply the admin field list, the file enumeration and the
''' CreateFile hook that runs whenever an item is attached. Selector changes from the criteria, and
''' from script evaluation in derived classes, surface as DataSourceChanged.
''' </summary>
Public MustInherit Class PortalItemRepositoryFile
    Implements IPortalItemRepository
    ''' <summary>
    ''' Flat list of the items this repository holds; every enumeration, count, lookup and filter
    ''' works on it, and the code that adds to it here only adds PortalItemFile instances.
    ''' </summary>
    Public m_itemList As New ArrayList
    ''' <summary>
    ''' Root item, created with this repository as its owner, that BuildFromItem attaches each
    ''' accepted file to as a child and that the Collection property returns.
    ''' </summary>
    Public m_collection As New PortalItemSimple(Me)

    Protected m_primaryKeyCount As Integer
    Protected m_primaryKeys() As String

    Protected m_savedContext As PortalData.DataContext

    Public MustOverride Function GetAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal getOnly As Boolean = False) As IList Implements IPortalItemRepository.GetAdminFieldList

    ''' <summary>
    ''' Returns the file entries to load and, through the ByRef area, the area they belong to;
    ''' BuildFromItem casts each entry to IO.FileInfo, so only such entries may be returned.
    ''' </summary>
    Protected MustOverride Function GetFileInfos(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, ByVal options As IPortalItemRepository.BuildOptions, ByRef area As PortalFile.Area) As ICollection

    ''' <summary>
    ''' Hook called by AttachItem before the item joins m_itemList, so a derived class can create
    ''' the backing file first.
    ''' </summary>
    Protected MustOverride Sub CreateFile(ByVal item As IPortalItem)

    Public Event ItemAdded As IPortalItemRepository.ItemAddedEventHandler Implements IPortalItemRepository.ItemAdded
    Public Event ItemDeleted As IPortalItemRepository.ItemDeletedEventHandler Implements IPortalItemRepository.ItemDeleted
    Public Event ReportError As IPortalItemRepository.ReportErrorEventHandler Implements IPortalItemRepository.ReportError
    Public Event DataSourceChanged As IPortalItemRepository.DataSourceChangedEventHandler Implements IPortalItemRepository.DataSourceChanged

    Public Sub New()
    End Sub

    Public Sub New(ByVal SiteInfo As PortalSites.SiteInfo)
        Me.SiteInfo = SiteInfo
    End Sub

    Private m_name As String
    Public Property Name() As String Implements IPortalItemRepository.Name
        Get
            Return m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property

    Private m_attributes As List(Of PortalItemRepositoryAttribute) = New List(Of PortalItemRepositoryAttribute)
    Public ReadOnly Property Attributes() As List(Of PortalItemRepositoryAttribute) Implements IPortalItemRepository.Attributes
        Get
            Return m_attributes
        End Get
    End Property

    Private m_defaultCulture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    Public Property DefaultCulture() As Globalization.CultureInfo Implements IPortalItemRepository.DefaultCulture
        Get
            Return m_defaultCulture
        End Get
        Set(ByVal value As Globalization.CultureInfo)
            m_defaultCulture = value
        End Set
    End Property


    Private m_siteInfo As PortalSites.SiteInfo
    Public Property SiteInfo() As PortalSites.SiteInfo Implements IPortalItemRepository.SiteInfo
        Get
            Return m_siteInfo
        End Get
        Set(ByVal value As PortalSites.SiteInfo)
            m_siteInfo = value
        End Set
    End Property

    ''' <summary>If the repository contains common settings
    ''' that need to be produced as a list for the user, then
    ''' produce that list</summary>
    Public ReadOnly Property GetCommonSettings() As System.Collections.IList Implements IPortalItemRepository.GetCommonSettings
        Get
            ' Read through the type name rather than an instance, so every repository of this kind
            ' hands out the same list.
            Return PortalItemFile.PortalItemSettingsFile.AttrList
        End Get
    End Property

    Private m_relatedRepositories As New IPortalItemRepository.RepositoryCollection
    Public ReadOnly Property RelatedRepositories() As IPortalItemRepository.RepositoryCollection Implements IPortalItemRepository.RelatedRepositories
        Get
            Return m_relatedRepositories
        End Get
    End Property

    Public ReadOnly Property Collection() As IPortalItem Implements IPortalItemRepository.Collection
        Get
            Return m_collection
        End Get
    End Property

    Private m_sourceItem As IPortalItem = Nothing
    Public Property [Source]() As IPortalItem Implements IPortalItemRepository.Source
        Get
            Return m_sourceItem
        End Get
        Set(ByVal Value As IPortalItem)
            m_sourceItem = Value
        End Set
    End Property

    Private m_dataItem As IPortalItem = Nothing
    Public Property DataItem() As IPortalItem
        Get
            Return m_dataItem
        End Get
        Set(ByVal Value As IPortalItem)
            m_dataItem = Value
        End Set
    End Property

    Sub OnSelectorChanged(ByVal sender As Object, ByVal args As IPortalSelectable.SelectorChangedEventArgs) Implements IPortalItemRepository.OnSelectorChanged
        ' Forwards selector changes as a generic data-source change; the selector arguments are
        ' dropped and EventArgs.Empty is sent instead.
        RaiseEvent DataSourceChanged(sender, System.EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Wired through WithEvents on m_criteria, so whichever DataLinkTest is currently assigned, by
    ''' the Criteria setter or by BuildFromItem, reports here.
    ''' </summary>
    Sub Criteria_SelectorChanged(ByVal sender As Object, ByVal args As IPortalSelectable.SelectorChangedEventArgs) Handles m_criteria.SelectorChanged
        OnSelectorChanged(sender, args)
    End Sub

    Private WithEvents m_criteria As PortalData.DataCollection.DataLinkTest = Nothing
    Public Property Criteria() As PortalData.DataCollection.DataLinkTest
        Get
            Return m_criteria
        End Get
        Set(ByVal Value As PortalData.DataCollection.DataLinkTest)
            m_criteria = Value
        End Set
    End Property

    Private m_localPath As String
    Public Property LocalPath() As String
        Get
            Return m_localPath
        End Get
        Set(ByVal Value As String)
            m_localPath = Value
        End Set
    End Property

    Private m_pathFilter As String
    Public Property PathFilter() As String
        Get
            Return m_pathFilter
        End Get
        Set(ByVal Value As String)
            m_pathFilter = Value
        End Set
    End Property

    Public Function BuildFromItem(ByVal paneItem As IPortalItem, _
                                    ByVal context As PortalData.DataContext, _
                                    Optional ByVal options As IPortalItemRepository.BuildOptions = Nothing, _
                                    Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean Implements IPortalItemRepository.BuildFromItem

        ' Captures the context's data item and makes paneItem the parent of the root collection
        ' before any files are attached beneath it.
        DataItem = context.DataItem()
        Collection.ItemParent() = paneItem

        Dim area As PortalFile.Area = Nothing
        ' area starts as Nothing and is filled in by the derived class; it is then copied onto
        ' every file's settings.
        Dim FileInfos As ICollection = GetFileInfos(paneItem, context, options, area)
        ' A new criteria object is built from the context on every build, replacing any assigned
        ' through Criteria; WithEvents moves the SelectorChanged handler to it.
        m_criteria = New PortalData.DataCollection.DataLinkTest(context)
        Dim id As Integer = 0
        For Each Info As IO.FileInfo In FileInfos
            Dim file As New PortalItemFile(Me)
            file.m_itemSettings.Info = Info
            file.m_itemSettings.Context = context
            file.m_itemSettings.Area = area
            ' IDs count every file entry, including rejected ones, so kept items can have gaps:
            ' with three entries where the second fails the test, the kept items get IDs 1 and 3.
            id = id + 1
            file.ItemID = id
            ' Only files passing the criteria are linked both ways to m_collection and appended to
            ' m_itemList; the list is not cleared first, so a repeated build adds to the earlier
            ' items.
            If m_criteria.Test(file) Then
                m_collection.AttachChild(file)
                file.ItemParent = m_collection
                m_itemList.Add(file)
            End If
        Next

        ' Failures inside GetFileInfos surface through ReportError in the derived class shown
        ' below, not through this result.
        Return True
    End Function

    Protected Sub OnDataSourceChanged(ByVal sender As Object, ByVal args As System.EventArgs)
        RaiseEvent DataSourceChanged(sender, args)
    End Sub


    ''' <summary>
    ''' Enumerates m_itemList directly, which is also what lets the GetItem overloads use For Each
    ''' over Me.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IPortalItemRepository.GetEnumerator
        Return m_itemList.GetEnumerator()
    End Function

    Public ReadOnly Property SyncRoot() As Object Implements IPortalItemRepository.SyncRoot
        Get
            Return m_itemList.SyncRoot
        End Get
    End Property

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements IPortalItemRepository.CopyTo
        m_itemList.CopyTo(array, index)
    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean Implements IPortalItemRepository.IsSynchronized
        Get
            Return m_itemList.IsSynchronized
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements IPortalItemRepository.Count
        Get
            Return m_itemList.Count
        End Get
    End Property

    '''<summary>Create a new IPortalItem and attach to repository</summary>
    Public Function CreateItem(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.CreateItem
        ' Name is not applied to the new item; it is attached straight away, so CreateFile and
        ' ItemAdded run before the caller gets it back.
        Dim file As New PortalItemFile(Me)
        AttachItem(file)
        Return file
    End Function

    '''<summary>Add an item to the repository</summary>
    Public Sub Add(ByVal _item As IPortalItem) Implements IPortalItemRepository.Add
        AttachItem(_item)
    End Sub
    '''<summary>Add an item to the repository</summary>
    Public Sub AttachItem(ByVal _item As IPortalItem) Implements IPortalItemRepository.AttachItem
        ' The cast throws InvalidCastException for anything that is not a PortalItemFile, before
        ' any state changes. The event is raised last so handlers see the item already listed and
        ' pointing at this repository.
        Dim file As PortalItemFile = CType(_item, PortalItemFile)
        CreateFile(_item)
        m_itemList.Add(file)
        file.Repository = Me
        RaiseEvent ItemAdded(Me, New PortalItemEventArgs(_item))
    End Sub

    Public Overridable Sub PrepNewItem(ByVal item As IPortalItem) Implements IPortalItemRepository.PrepNewItem
        'does nothing in the base
    End Sub

    '''<summary>Remove an item from the repository</summary>
    Public Sub DetachItem(ByVal _item As IPortalItem) Implements IPortalItemRepository.DetachItem
        Dim file As PortalItemFile = CType(_item, PortalItemFile)
        _item.Repository = Nothing
        ' Deletes the file on disk through its FileInfo, which does nothing if the file is already
        ' gone; the repository reference is cleared first, and ItemDeleted fires only after the
        ' item has left both its parent and m_itemList.
        If file.m_itemSettings.Info IsNot Nothing Then file.m_itemSettings.Info.Delete()
        Dim ItemParent As IPortalItem = _item.ItemParent
        If ItemParent IsNot Nothing Then
            ItemParent.DetachChild(_item)
        End If
        m_itemList.Remove(file)
        RaiseEvent ItemDeleted(Me, New PortalItemEventArgs(_item))
    End Sub

    Public Sub Filter(ByVal filter As PortalData.DataCollection.DataLinkTest) Implements IPortalItemRepository.Filter
        Dim ScanPos As Integer = 0
        ' The index advances only when an item is kept, because RemoveAt shifts later items down:
        ' for items A, B, C with B failing, B is removed at index 1 and C is tested next at that
        ' same index. Only m_itemList is pruned; children of m_collection are left as they are.
        While ScanPos < m_itemList.Count
            Dim _item As IPortalItem = CType(m_itemList(ScanPos), IPortalItem)
            If Not filter.Test(_item) Then
                m_itemList.RemoveAt(ScanPos)
            Else
                ScanPos = ScanPos + 1
            End If
        End While
    End Sub

    Public Property ItemByName(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.ItemByName
        Get
            Return GetItem(Name)
        End Get
        Set(ByVal Value As IPortalItem)
            ' Assigning sets the item's name to the key and then attaches it; an existing item of
            ' that name is not replaced, so lookups by that name return whichever was listed
            ' first.
            Value.ItemName = Name
            AttachItem(Value)
        End Set
    End Property

    Public ReadOnly Property ItemByID(ByVal ID As Integer) As IPortalItem Implements IPortalItemRepository.ItemByID
        Get
            Return GetItem(ID)
        End Get
    End Property

    ''' <summary>
    ''' Temporary IDs count down from here: the first call returns -6 and the next -7, so they stay
    ''' negative and apart from the positive IDs BuildFromItem assigns.
    ''' </summary>
    Protected m_lastTempID As Integer = -5
    Public Function AllocateTempID() As Integer Implements IPortalItemRepository.AllocateTempID
        m_lastTempID -= 1
        Return m_lastTempID
    End Function

    Public ReadOnly Property Item(ByVal Index As Integer) As IPortalItem Implements IPortalItemRepository.Item
        Get
            Return CType(m_itemList(Index), IPortalItem)
        End Get
    End Property
    Public Function GetItem(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.GetItem
        ' Linear scan returning the first match, or Nothing; every listed element must be a
        ' PortalItemFile for the For Each cast to succeed.
        For Each i As PortalItemFile In Me
            If i.ItemName = Name Then Return i
        Next
        Return Nothing
    End Function
    Public Function GetItem(ByVal ID As Integer) As IPortalItem
        For Each i As PortalItemFile In Me
            If i.ItemID = ID Then Return i
        Next
        Return Nothing
    End Function

    '''<summary>Save or update the item, allocating primary key
    ''' if required</summary>
    Public Function SaveItem(ByVal _item As IPortalItem) As IPortalItemRepository.SaveResults Implements IPortalItemRepository.SaveItem
        ' Only an item whose ItemID is -4 is changed, taking the current list count as its ID:
        ' with three items listed it becomes 3. Every call reports Success, and nothing is written
        ' to disk here.
        If _item IsNot Nothing AndAlso _item.ItemID = -4 Then
            'we only support creating new items and not updating items in this implementation
            _item.ItemID = m_itemList.Count
        End If
        Return IPortalItemRepository.SaveResults.Success
    End Function

    Public Overridable Sub BeginMultipleSave() Implements IPortalItemRepository.BeginMultipleSave
    End Sub

    Public Overridable Sub EndMultipleSave() Implements IPortalItemRepository.EndMultipleSave
    End Sub

    ''' <summary>
    ''' No reference format is produced; both BuildRef and ResolveRef return Nothing for any input.
    ''' </summary>
    Public Function BuildRef(ByVal ID As Integer, ByVal context As PortalData.DataContext) As String Implements IPortalItemRepository.BuildRef
        Return Nothing
    End Function

    Public Function ResolveRef(ByVal Ref As String, ByVal context As PortalData.DataContext) As IPortalItem Implements IPortalItemRepository.ResolveRef
        Return Nothing
    End Function

    ''' <summary>
    ''' Raises ReportError with this repository as sender; the derived class uses it for directory
    ''' and listing failures.
    ''' </summary>
    Public Sub OnError(ByVal e As PortalItemErrorEventArgs)
        RaiseEvent ReportError(Me, e)
    End Sub

End Class


''' <summary>
''' Lists files and folders from a site area as portal items. The admin fields set the area, path,
''' filter pattern and boolean options, and GetFileInfos reads them back from the pane item when
''' building.
''' </summary>
Public Class PortalItemRepositoryFileDir
    Inherits PortalItemRepositoryFile

    ''' <summary>
    ''' Descriptors for the boolean options offered in GetAdminFieldList; the setting names they are
    ''' paired with there are the keys GetFileInfos and GetLocalPath read.
    ''' </summary>
    Public Shared DataSourceFilterShowFiles As New FieldDescriptor(FieldGroups.DataSourceFilter, "Include Files", 160)
    Public Shared DataSourceFilterShowDirs As New FieldDescriptor(FieldGroups.DataSourceFilter, "Include Folders", 161)
    Public Shared DataSourceFilterShowHidden As New FieldDescriptor(FieldGroups.DataSourceFilter, "Include Hidden", 162)
    Public Shared DataSourceOptionsShowSubDirs As New FieldDescriptor(FieldGroups.DataSourceOptions, "Search Sub-Folders", 163)
    Public Shared DataSourceOptionsCreatePath As New FieldDescriptor(FieldGroups.DataSourceOptions, "Create Directories", 164)

    Public Sub New()
        MyBase.New()

    End Sub


    Public Overrides Function GetAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal getOnly As Boolean = False) As System.Collections.IList
        Dim FieldList As New ArrayList
        Dim areaChoice As PortalFieldChoice
        ' The Area choice is filled with the site's available areas in enumeration order, each
        ' added with its name and a position counter starting at 0.
        areaChoice = PortalData.DataCollection.CreateScriptableChoice(FieldList, item, "Area", PortalData.DataSourceSourceArea, context, False, Nothing, False)
        areaChoice.Width = 40

        Dim position As Integer = 0
        For Each area As PortalFile.Area In context.Site.SiteInfo.AvailableAreas
            areaChoice.AddItem(position, area.Name, area.Name, False)
            position += 1
        Next

        PortalData.DataCollection.CreateScriptableChoice(FieldList, item, "Path", PortalData.DataSourceSourcePath, context, False, Nothing, False)
        PortalData.DataCollection.CreateScriptableChoice(FieldList, item, "Filter", PortalData.DataSourceSourceFilterPattern, context, False, Nothing, False)
        ' These setting names must match the GetBooleanSetting keys read during a build, where
        ' each defaults to False when unset.
        FieldList.Add(New PortalFieldBoolean(item, "ShowFiles", DataSourceFilterShowFiles, False, False, Nothing))
        FieldList.Add(New PortalFieldBoolean(item, "ShowDirs", DataSourceFilterShowDirs, False, False, Nothing))
        FieldList.Add(New PortalFieldBoolean(item, "ShowHidden", DataSourceFilterShowHidden, False, False, Nothing))
        FieldList.Add(New PortalFieldBoolean(item, "Recursive", DataSourceOptionsShowSubDirs, False, False, Nothing))
        FieldList.Add(New PortalFieldBoolean(item, "CreatePath", DataSourceOptionsCreatePath, False, False, Nothing))
        FieldList.Add(New PortalFieldBoolean(item, "HideErrors", PortalData.DataSourceOptionsHideErrors, False, False, Nothing))
        ' Criteria fields are appended last, after the source fields.
        PortalData.DataCollection.DataLinkTest.AdminFieldList(FieldList, item, context)

        Return FieldList
    End Function

    ''' <summary>
    ''' Nothing is created on disk when an item is attached to this repository.
    ''' </summary>
    Protected Overrides Sub CreateFile(ByVal item As IPortalItem)
    End Sub

    Private Function GetLocalPath(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, ByVal options As IPortalItemRepository.BuildOptions, ByRef area As PortalFile.Area) As String
        ' Path and Filter are script values; OnSelectorChanged is handed to the evaluator as its
        ' change callback, which leads on to DataSourceChanged.
        Dim path As String = PortalScript.PortalScriptedValue.EvalToString(paneItem.Value("Path"), context, AddressOf OnSelectorChanged, Nothing, Nothing)
        Dim areaName As String = paneItem.Value("Area")

        Dim si As PortalSites.SiteInfo = context.Site.SiteInfo

        ' An empty area name returns Nothing without touching area, so the caller sees area as
        ' Nothing and lists nothing.
        If areaName <> "" Then

            area = si.AvailableAreas(areaName)

            Dim resolvedPath As String = Nothing
            ' A resource URL resolves itself and replaces area with the one it names; otherwise
            ' the path is resolved inside the named area, and an unknown area leaves resolvedPath
            ' as Nothing.
            If PortalFile.ResourceUrl.IsResourceUrl(path) Then
                Dim r As New PortalFile.ResourceUrl(si, path, Nothing)
                resolvedPath = r(context)
                area = r.Area
            Else
                If area IsNot Nothing Then resolvedPath = area.LocalPath(path, context)
            End If

            ' With CreatePath set the directory is created before listing;
            ' Directory.CreateDirectory does nothing for an existing folder and throws for a
            ' Nothing path, which is then reported like any other failure unless HideErrors is
            ' set.
            If paneItem.ItemSettings.GetBooleanSetting("CreatePath", False) Then
                Try
                    System.IO.Directory.CreateDirectory(resolvedPath)
                Catch ex As Exception
                    If Not paneItem.ItemSettings.GetBooleanSetting("HideErrors", False) Then
                        OnError(New PortalItemErrorEventArgs("Notice_ReadError", paneItem, ex))
                    End If
                End Try
            End If

            Return resolvedPath
        Else
            Return Nothing
        End If
    End Function

    Protected Overrides Function GetFileInfos(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, ByVal options As IPortalItemRepository.BuildOptions, ByRef area As PortalFile.Area) As ICollection
        Dim infoList As New ArrayList
        Try
            ' Also stores the resolved path in LocalPath, and area receives its value here.
            LocalPath = GetLocalPath(paneItem, context, options, area)

            If area IsNot Nothing Then
                Dim filePattern As String = PortalScript.PortalScriptedValue.EvalToString(paneItem.Value("Filter"), context, AddressOf OnSelectorChanged, Nothing, Nothing)
                Dim showHidden As Boolean = paneItem.ItemSettings.GetBooleanSetting("ShowHidden", False)
                Dim showDirs As Boolean = paneItem.ItemSettings.GetBooleanSetting("ShowDirs", False)
                Dim showFiles As Boolean = paneItem.ItemSettings.GetBooleanSetting("ShowFiles", False)
                Dim showSubs As Boolean = paneItem.ItemSettings.GetBooleanSetting("Recursive", False)

                ' An empty pattern becomes *.* so all entries match, and the effective pattern is
                ' kept in PathFilter.
                If filePattern = "" Then filePattern = "*.*"
                PathFilter = filePattern
                ' An empty or Nothing LocalPath skips listing, since VB compares Nothing as equal
                ' to an empty string.
                If LocalPath <> "" Then area.GetFileInfos(infoList, LocalPath, filePattern, showDirs, showFiles, showHidden, showSubs)
            End If
        Catch ex As Exception
            ' Any failure is reported as Notice_ReadError unless HideErrors is set, and whatever
            ' was collected so far, possibly nothing, is still returned rather than Nothing.
            If Not paneItem.ItemSettings.GetBooleanSetting("HideErrors", False) Then OnError(New PortalItemErrorEventArgs("Notice_ReadError", paneItem, ex))
        End Try
        Return infoList
    End Function

End Class
