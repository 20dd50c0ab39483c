''' <summary>
''' Abstack base class that handles repositories that proxy another repository (filtered for instance)
''' </summary>
Public MustInherit Class PortalReferedRepository
    Implements IPortalItemRepository

    ''' <summary>
    ''' Starts as an empty in-memory repository, so forwarding members have a target before any
    ''' build. Being WithEvents, replacing it through ReferedRep moves the event handlers below to
    ''' the new repository.
    ''' </summary>
    Private WithEvents m_referedRep As IPortalItemRepository = New PortalItemRepositoryMemory

    ''' <summary>
    ''' The local view behind Count, enumeration, Item(index) and CopyTo. Lookups by name or ID go
    ''' to the referred repository instead, so after Filter, GetItem can still find an item that
    ''' enumeration no longer shows.
    ''' </summary>
    Private m_items As New ArrayList

    Private m_attributes As New List(Of PortalItemRepositoryAttribute)

    Public MustOverride Function BuildFromItem(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal options As IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean Implements IPortalItemRepository.BuildFromItem

    ''' <summary>
    ''' Assigning a repository copies all of its items into the local view, discarding any earlier
    ''' Filter result. Assigning Nothing keeps the old view.
    ''' </summary>
    Public Property ReferedRep() As IPortalItemRepository
        Get
            Return m_referedRep
        End Get
        Set(ByVal value As IPortalItemRepository)
            m_referedRep = value
            If m_referedRep IsNot Nothing Then
                m_items = New ArrayList(m_referedRep)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Attributes come from the referred repository, not from a list of this class's own.
    ''' </summary>
    Public ReadOnly Property Attributes() As System.Collections.Generic.List(Of PortalItemRepositoryAttribute) Implements IPortalItemRepository.Attributes
        Get
            Return m_referedRep.Attributes
        End Get
    End Property

    ''' <summary>
    ''' These ICollection members answer for the local view, not for the referred repository.
    ''' </summary>
    ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return m_items.IsSynchronized
        End Get
    End Property


    ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return m_items.Count
        End Get
    End Property


    Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        m_items.CopyTo(array, index)
    End Sub


    Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_items.GetEnumerator()
    End Function


    ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return m_items.SyncRoot
        End Get
    End Property

    ''' <summary>
    ''' CreateItem and Add only forward; the local view is not touched, unlike AttachItem and
    ''' DetachItem.
    ''' </summary>
    Public Overridable Overloads Function CreateItem(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.CreateItem
        Return ReferedRep.CreateItem(Name)
    End Function
    Public Overridable Overloads Sub Add(ByVal item As IPortalItem) Implements IPortalItemRepository.Add
        ReferedRep.Add(item)
    End Sub

    ''' <summary>
    ''' The item enters the local view before the referred repository, and it stays visible there
    ''' even if it would fail the current filter.
    ''' </summary>
    Public Overridable Sub AttachItem(ByVal item As IPortalItem) Implements IPortalItemRepository.AttachItem
        m_items.Add(item)
        ReferedRep.AttachItem(item)
    End Sub

    Public Overridable Sub PrepNewItem(ByVal item As IPortalItem) Implements IPortalItemRepository.PrepNewItem
        ReferedRep.PrepNewItem(item)
    End Sub

    ''' <summary>
    ''' ArrayList.Remove does nothing for an absent item, so detaching an item outside the view
    ''' still reaches the referred repository.
    ''' </summary>
    Public Overridable Sub DetachItem(ByVal item As IPortalItem) Implements IPortalItemRepository.DetachItem
        m_items.Remove(item)
        ReferedRep.DetachItem(item)
    End Sub

    Public Overridable Function GetItem(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.GetItem
        Return ReferedRep.GetItem(Name)
    End Function


    Public Overloads Overridable Function SaveItem(ByVal item As IPortalItem) As IPortalItemRepository.SaveResults Implements IPortalItemRepository.SaveItem
        Return ReferedRep.SaveItem(item)
    End Function

    Public Overridable Sub BeginMultipleSave() Implements IPortalItemRepository.BeginMultipleSave
        ReferedRep.BeginMultipleSave()
    End Sub

    Public Overridable Sub EndMultipleSave() Implements IPortalItemRepository.EndMultipleSave
        ReferedRep.EndMultipleSave()
    End Sub

    Public Property Name() As String Implements IPortalItemRepository.Name
        Get
            Return ReferedRep.Name
        End Get
        Set(ByVal value As String)
            ReferedRep.Name = value
        End Set
    End Property

    Public Overridable Property DefaultCulture() As System.Globalization.CultureInfo Implements IPortalItemRepository.DefaultCulture
        Get
            Return ReferedRep.DefaultCulture
        End Get
        Set(ByVal value As System.Globalization.CultureInfo)
            ReferedRep.DefaultCulture = value
        End Set
    End Property

    Default Public Overridable Property ItemByName(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.ItemByName
        Get
            Return ReferedRep.ItemByName(Name)
        End Get
        Set(ByVal value As IPortalItem)
            ReferedRep.ItemByName(Name) = value
        End Set
    End Property

    Public Overridable ReadOnly Property ItemByID(ByVal ID As Integer) As IPortalItem Implements IPortalItemRepository.ItemByID
        Get
            Return ReferedRep.ItemByID(ID)
        End Get
    End Property

    ''' <summary>
    ''' Indexes the local view, so positions follow enumeration order after filtering. An
    ''' out-of-range index throws from ArrayList.
    ''' </summary>
    Public Overridable ReadOnly Property Item(ByVal Index As Integer) As IPortalItem Implements IPortalItemRepository.Item
        Get
            Return CType(m_items(Index), IPortalItem)
        End Get
    End Property

    Public Overridable ReadOnly Property GetCommonSettings() As System.Collections.IList Implements IPortalItemRepository.GetCommonSettings
        Get
            Return ReferedRep.GetCommonSettings
        End Get
    End Property

    ''' <summary>
    ''' Always filters the full referred repository, never the current view, so repeated calls do
    ''' not compound. The referred SyncRoot is held while enumerating. The new list is built aside
    ''' and swapped in under a lock on this object, so readers holding that lock never see a
    ''' half-built list. With 5 referred items of which 2 pass, Count becomes 2.
    ''' </summary>
    Public Sub Filter(ByVal filter As PortalData.DataCollection.DataLinkTest) Implements IPortalItemRepository.Filter
        Dim arr As New ArrayList
        SyncLock ReferedRep.SyncRoot
            For Each itm As IPortalItem In ReferedRep
                If filter.Test(itm) Then
                    arr.Add(itm)
                End If
            Next
            SyncLock Me
                m_items = arr
            End SyncLock
        End SyncLock
    End Sub

    Public Overridable Function AllocateTempID() As Integer Implements IPortalItemRepository.AllocateTempID
        Return Me.ReferedRep.AllocateTempID()
    End Function

    ''' <summary>
    ''' Nothing gives False. A successful build replaces ReferedRep and so resets the view to every
    ''' item. A failed build keeps the current repository.
    ''' </summary>
    Public Overloads Overridable Function BuildFromReferedItem(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal options As IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing, Optional ByVal recursecount As Integer = 0) As Boolean
        If item Is Nothing Then Return False
        Dim r As IPortalItemRepository
        r = PortalData.DataCollection.BuildRepositoryFromItem(item, context, options, errorHandler, recursecount)
        If r IsNot Nothing Then
            ReferedRep = r
            Return True
        End If
        Return False
    End Function

    Public Overridable Function GetAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal getOnly As Boolean = False) As System.Collections.IList Implements IPortalItemRepository.GetAdminFieldList
        Return ReferedRep.GetAdminFieldList(item, context, getOnly)
    End Function

    Public Overridable ReadOnly Property Collection() As IPortalItem Implements IPortalItemRepository.Collection
        Get
            Return ReferedRep.Collection
        End Get
    End Property

    Public Overridable Property Source() As IPortalItem Implements IPortalItemRepository.Source
        Get
            Return ReferedRep.Source
        End Get
        Set(ByVal value As IPortalItem)
            ReferedRep.Source = value
        End Set
    End Property

    Public Overridable Function BuildRef(ByVal ID As Integer, ByVal context As PortalData.DataContext) As String Implements IPortalItemRepository.BuildRef
        Return ReferedRep.BuildRef(ID, context)
    End Function


    Public Overridable Function ResolveRef(ByVal Ref As String, ByVal context As PortalData.DataContext) As IPortalItem Implements IPortalItemRepository.ResolveRef
        Return ReferedRep.ResolveRef(Ref, context)
    End Function


    Public Overridable Property SiteInfo() As PortalSites.SiteInfo Implements IPortalItemRepository.SiteInfo
        Get
            Return ReferedRep.SiteInfo
        End Get
        Set(ByVal value As PortalSites.SiteInfo)
            ReferedRep.SiteInfo = value
        End Set
    End Property

    Public Event ItemAdded(ByVal sender As Object, ByVal piArgs As PortalItemEventArgs) Implements IPortalItemRepository.ItemAdded

    Public Event ItemDeleted(ByVal sender As Object, ByVal piArgs As PortalItemEventArgs) Implements IPortalItemRepository.ItemDeleted

    Public Overridable ReadOnly Property RelatedRepositories() As IPortalItemRepository.RepositoryCollection Implements IPortalItemRepository.RelatedRepositories
        Get
            Return ReferedRep.RelatedRepositories
        End Get
    End Property

    Public Event ReportError(ByVal sender As Object, ByVal pierArgs As PortalItemErrorEventArgs) Implements IPortalItemRepository.ReportError

    Public Event DataSourceChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements IPortalItemRepository.DataSourceChanged

    ''' <summary>
    ''' These handlers pass the original sender through, so subscribers see the referred repository
    ''' as the source rather than this wrapper.
    ''' </summary>
    Public Overridable Sub OnItemAdded(ByVal sender As Object, ByVal piArgs As PortalItemEventArgs) Handles m_referedRep.ItemAdded
        RaiseEvent ItemAdded(sender, piArgs)
    End Sub

    Public Overridable Sub OnItemDeleted(ByVal sender As Object, ByVal piArgs As PortalItemEventArgs) Handles m_referedRep.ItemDeleted
        RaiseEvent ItemDeleted(sender, piArgs)
    End Sub

    Public Overridable Sub OnReportError(ByVal sender As Object, ByVal pierArgs As PortalItemErrorEventArgs) Handles m_referedRep.ReportError
        RaiseEvent ReportError(sender, pierArgs)
    End Sub

    Public Overridable Sub OnDataSourceChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_referedRep.DataSourceChanged
        RaiseEvent DataSourceChanged(sender, e)
    End Sub


    ''' <summary>
    ''' Reports a selector change as a data source change with empty args; it does not refilter by
    ''' itself.
    ''' </summary>
    Protected Overridable Sub OnSelectorChanged(ByVal sender As Object, ByVal args As IPortalSelectable.SelectorChangedEventArgs) Implements IPortalItemRepository.OnSelectorChanged
        RaiseEvent DataSourceChanged(sender, EventArgs.Empty)
    End Sub

End Class

''' <summary>
''' Creates a repository that links itself to another repository.
''' </summary>
Public Class PortalSharedRepository
    Inherits PortalReferedRepository

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The count given here is passed on when BuildFromItem builds the provider repository.
    ''' </summary>
    Public Sub New(ByVal recursecount As Integer)
        Me.RecurseCount = recursecount
    End Sub
    Private m_recurseCount As Integer = 0
    Public Property RecurseCount() As Integer
        Get
            Return m_recurseCount
        End Get
        Set(ByVal value As Integer)
            m_recurseCount = value
        End Set
    End Property

    ''' <summary>
    ''' Handles changes of the criteria set up by BuildFromItem; because m_criteria is WithEvents,
    ''' the handler attaches when that field is assigned.
    ''' </summary>
    Public Sub Criteria_SelectorChanged(ByVal sender As Object, ByVal args As IPortalSelectable.SelectorChangedEventArgs) Handles m_criteria.SelectorChanged
        OnSelectorChanged(sender, args)
    End Sub


    ''' <summary>
    ''' Kept after the build so that PrepNewItem can stamp link values on new items and selector
    ''' changes can be heard.
    ''' </summary>
    Private WithEvents m_criteria As PortalData.DataCollection.DataLinkTest = Nothing

    ''' <summary>
    ''' An empty DataProviderRef or one that does not resolve gives False. Once the reference
    ''' resolves and its repository builds, the result is True.
    ''' </summary>
    Public Overloads Overrides Function BuildFromItem(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal options As IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean
        ' The reference to the provider item comes from the pane item's DataProviderRef setting.
        Dim ref As String = paneItem.value("DataProviderRef")
        If ref <> "" Then
            ' The reference is resolved relative to the caller's context.
            Dim itm As IPortalItem = context.GetQualifiedItem(ref)
            If Not itm Is Nothing Then
                ' The provider context keeps the caller's DataItem and Pane, so the built
                ' repository sees the same current record.
                Dim ctx As New PortalData.DataContext(context, itm, context.DataItem, context.Pane)
                Dim r As IPortalItemRepository = PortalData.DataCollection.BuildRepositoryFromItem(itm, ctx, options, errorHandler, RecurseCount)

                If r IsNot Nothing Then
                    ReferedRep = r
                    ' ReferedRep is set first because that assignment reloads the full view, which
                    ' Filter then narrows. The criteria are built from the caller's context, not
                    ' from the provider context.
                    m_criteria = New PortalData.DataCollection.DataLinkTest(context)
                    Filter(m_criteria)
                    Return True
                End If
            End If
            Return False
        End If
        ' if no data built then return false
        Return False
    End Function

    ''' <summary>
    ''' Assigns new items Links to the local repository (to associate a new item to the repository)
    ''' </summary>
    Public Overrides Sub PrepNewItem(ByVal item As IPortalItem)
        'associate link to table using link
        If m_criteria IsNot Nothing Then
            ' Link values are written before the item reaches the referred repository's
            ' PrepNewItem, so a new item carries the link that makes it pass the filter.
            m_criteria.AssignLinkValues(item)
        End If
        MyBase.PrepNewItem(item)
    End Sub

    ''' <summary>
    ''' Handles admin fields associated to the link to the repository (Providing a reason to use this repository)
    ''' </summary>
    Public Overrides Function GetAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal getOnly As Boolean = False) As System.Collections.IList
        ' Only the link fields are returned; the referred repository's own admin fields, which the
        ' base class would forward, are not included.
        Dim arr As New ArrayList
        PortalData.DataCollection.DataLinkTest.AdminFieldList(arr, item, context)
        Return arr
    End Function

End Class
