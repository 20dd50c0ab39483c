Imports System.Web.UI

''' <summary>
''' Base of every portal item. It keeps the item's place (repository, parent, class it inherits
''' from, name, order, state); subclasses keep the settings, the role lists and the children.
''' Settings are read through ItemSettings, which follows the inheritance chain and the culture.
''' </summary>
Public MustInherit Class PortalItemBase
    Implements IPortalItem

    Protected Friend m_repository As IPortalItemRepository
    Protected Friend m_itemID As Integer
    Protected Friend m_itemIndex As Integer
    Protected Friend m_itemName As String
    Protected Friend m_itemParent As IPortalItem
    Protected Friend m_itemPaneClass As String
    Protected Friend m_inheritsFrom As IPortalItem
    Protected Friend m_inheritsFromName As String
    Protected Friend m_itemState As PortalItemState = PortalItemState.Active
    Protected Friend m_itemSource As Object
    Protected Friend m_isNew As Boolean = True
    Protected Friend m_isChanged As Boolean = False

    Public Event ChildAdded(ByVal sender As Object, ByVal piArgs As PortalItemEventArgs) Implements IPortalItem.ChildAdded
    Public Event ChildDeleted(ByVal sender As Object, ByVal piArgs As PortalItemEventArgs) Implements IPortalItem.ChildDeleted
    Public Event Changed(ByVal sender As Object, ByVal piArgs As PortalItemEventArgs) Implements IPortalItem.Changed
    Public Event Saved(ByVal sender As Object, ByVal piArgs As PortalItemEventArgs) Implements IPortalItem.Saved
    Public Event SaveFailed(ByVal sender As Object, ByVal piArgs As PortalItemErrorEventArgs) Implements IPortalItem.SaveFailed
    Public Event Saving(ByVal sender As Object, ByVal piArgs As PortalItemEventArgs) Implements IPortalItem.Saving
    Public Event Action(ByVal sender As Object, ByVal piArgs As PortalItemActionEventArgs) Implements IPortalItem.Action

    Public Sub New(ByVal repository As IPortalItemRepository)
        m_repository = repository
    End Sub

#Region "Place"

    Public Overridable Property Repository() As IPortalItemRepository Implements IPortalItem.Repository
        Get
            Return m_repository
        End Get
        Set(ByVal Value As IPortalItemRepository)
            m_repository = Value
        End Set
    End Property

    Public Overridable Property ItemID() As Integer Implements IPortalItem.ItemID
        Get
            Return m_itemID
        End Get
        Set(ByVal Value As Integer)
            m_itemID = Value
        End Set
    End Property

    Public Overridable Property ItemName() As String Implements IPortalItem.ItemName
        Get
            Return m_itemName
        End Get
        Set(ByVal Value As String)
            m_itemName = Value
        End Set
    End Property

    Public Overridable Property ItemParent() As IPortalItem Implements IPortalItem.ItemParent
        Get
            Return m_itemParent
        End Get
        Set(ByVal Value As IPortalItem)
            m_itemParent = Value
        End Set
    End Property

    Public Overridable Property ItemOrder() As Integer Implements IPortalItem.ItemOrder
        Get
            Return m_itemIndex
        End Get
        Set(ByVal Value As Integer)
            m_itemIndex = Value
        End Set
    End Property

    Public Overridable Property ItemPaneClass() As String Implements IPortalItem.ItemPaneClass
        Get
            Return m_itemPaneClass
        End Get
        Set(ByVal Value As String)
            m_itemPaneClass = Value
        End Set
    End Property

    Public Overridable Property ItemState() As PortalItemState Implements IPortalItem.ItemState
        Get
            Return m_itemState
        End Get
        Set(ByVal Value As PortalItemState)
            m_itemState = Value
        End Set
    End Property

    Public Overridable Property ItemSource() As Object Implements IPortalItem.ItemSource
        Get
            Return m_itemSource
        End Get
        Set(ByVal Value As Object)
            m_itemSource = Value
        End Set
    End Property

    ''' <summary>
    ''' The Title setting, or the item name when it has none.
    ''' </summary>
    Public Overridable ReadOnly Property Title() As String Implements IPortalItem.Title
        Get
            Dim result As String = Value("Title")
            If result = "" Then result = ItemName
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Linking to another class drops the old class name; the name is then derived from the
    ''' linked item. Linking by the stored name (ConnectInheritance) keeps it.
    ''' </summary>
    Public Overridable Property InheritsFrom() As IPortalItem Implements IPortalItem.InheritsFrom
        Get
            Return m_inheritsFrom
        End Get
        Set(ByVal Value As IPortalItem)
            If m_inheritsFrom IsNot Nothing AndAlso Value IsNot m_inheritsFrom Then m_inheritsFromName = Nothing
            m_inheritsFrom = Value
        End Set
    End Property

    ''' <summary>
    ''' The dotted name (e.g. "Standard.PortalSite") that FindItem resolves. A new name unlinks the
    ''' item, so that ConnectInheritance links it to the new class.
    ''' </summary>
    Public Overridable Property InheritsFromName() As String Implements IPortalItem.InheritsFromName
        Get
            If m_inheritsFromName = "" AndAlso m_inheritsFrom IsNot Nothing Then
                Return PortalItemHelper.InheritanceName(m_inheritsFrom, Me)
            End If
            Return m_inheritsFromName
        End Get
        Set(ByVal Value As String)
            If Value <> InheritsFromName Then m_inheritsFrom = Nothing
            m_inheritsFromName = Value
        End Set
    End Property

#End Region

#Region "Settings"

    Public MustOverride ReadOnly Property ItemSettings() As IPortalItemSettings Implements IPortalItem.ItemSettings

    ''' <summary>
    ''' The setting's text in the current culture, from the item or the classes it inherits from;
    ''' defValue when no value is found.
    ''' </summary>
    Default Public Property Value(ByVal settingName As String, ByVal defValue As String) As String Implements IPortalItem.Value
        Get
            Dim result As Object = Nothing
            If ItemSettings.FindSetting(settingName, result, True, Nothing) Then
                Return PortalHelper.SafeCStr(result, defValue)
            End If
            Return defValue
        End Get
        Set(ByVal Value As String)
            ItemSettings.SetSetting(settingName, Value)
        End Set
    End Property

    ''' <summary>
    ''' A missing setting reads as "".
    ''' </summary>
    Default Public Property Value(ByVal settingName As String) As String Implements IPortalItem.Value
        Get
            Return Value(settingName, "")
        End Get
        Set(ByVal Value As String)
            ItemSettings.SetSetting(settingName, Value)
        End Set
    End Property

    Default Public Property Value(ByVal which As Integer) As String Implements IPortalItem.Value
        Get
            Return ItemRoles(which)
        End Get
        Set(ByVal Value As String)
            ItemRoles(which) = Value
        End Set
    End Property

#End Region

#Region "Rights"

    ''' <summary>
    ''' The role list of one kind (IPortalItem.Roles), roles separated by ";".
    ''' </summary>
    Public MustOverride Property ItemRoles(ByVal which As Integer) As String Implements IPortalItem.ItemRoles

    ''' <summary>
    ''' An item without a role list of this kind follows its parent, as the rows of a list follow
    ''' the pane that shows them; with no list up to the top, the right is not granted.
    ''' </summary>
    Protected Function UserHasRole(ByVal which As IPortalItem.Roles) As Boolean
        Dim item As IPortalItem = Me
        Do Until item Is Nothing
            Dim roles As String = item.ItemRoles(which)
            If roles <> "" Then Return PortalUser.IsInRoles(roles, Me)
            item = item.ItemParent
        Loop
        Return False
    End Function

    Public ReadOnly Property IsAccessable() As Boolean Implements IPortalItem.IsAccessable
        Get
            Return UserHasRole(IPortalItem.Roles.ROLE_ACCESS)
        End Get
    End Property

    Public ReadOnly Property IsEditable() As Boolean Implements IPortalItem.IsEditable
        Get
            Return UserHasRole(IPortalItem.Roles.ROLE_EDIT)
        End Get
    End Property

    Public ReadOnly Property IsAdminable() As Boolean Implements IPortalItem.IsAdminable
        Get
            Return UserHasRole(IPortalItem.Roles.ROLE_ADMIN)
        End Get
    End Property

    ''' <summary>
    ''' Accessible, and the PI_Visible setting (a script, e.g. "{!Mode}=edit") is not false.
    ''' </summary>
    Public ReadOnly Property IsVisible(ByVal context As PortalData.DataContext, Optional ByVal changedHandler As IPortalSelectable.SelectorChangedEventHandler = Nothing, _
                                Optional ByVal changingHandler As IPortalSelectable.SelectorChangingEventHandler = Nothing) As Boolean Implements IPortalItem.IsVisible
        Get
            If Not IsAccessable Then Return False
            Return CBool(PortalHelper.SafeCBool(PortalScript.PortalScriptedValue.Eval(Value("PI_Visible"), context, changedHandler, changingHandler, Nothing), True))
        End Get
    End Property

    ''' <summary>
    ''' The PI_Enabled setting (a script); defaultValue when it is not set.
    ''' </summary>
    Public ReadOnly Property IsEnabled(ByVal context As PortalData.DataContext, Optional ByVal changedHandler As IPortalSelectable.SelectorChangedEventHandler = Nothing, _
                                Optional ByVal changingHandler As IPortalSelectable.SelectorChangingEventHandler = Nothing, Optional ByVal defaultValue As Boolean = True) As Boolean Implements IPortalItem.IsEnabled
        Get
            Return CBool(PortalHelper.SafeCBool(PortalScript.PortalScriptedValue.Eval(Value("PI_Enabled"), context, changedHandler, changingHandler, Nothing), defaultValue))
        End Get
    End Property

#End Region

#Region "Children"

    Public MustOverride ReadOnly Property Children(Optional ByVal itemstates As PortalItemState = PortalItemState.Active) As IList Implements IPortalItem.Children
    Public MustOverride ReadOnly Property HasChildren() As Boolean Implements IPortalItem.HasChildren

    ''' <summary>
    ''' A new list of the items whose state is one of states, in the list's order.
    ''' </summary>
    Public Shared Function FilterByState(ByVal list As IList, ByVal states As PortalItemState) As ArrayList
        Dim result As New ArrayList
        For Each item As IPortalItem In list
            If (item.ItemState And states) <> 0 Then result.Add(item)
        Next
        Return result
    End Function

    Public ReadOnly Property ItemChildren(ByVal scope As eItemFilterScope) As PortalItemCollection Implements IPortalItem.ItemChildren
        Get
            Dim result As New ArrayList
            AddFieldItems(Me, result)
            Return New PortalItemCollection(result)
        End Get
    End Property

    Private Shared Sub AddFieldItems(ByVal parent As IPortalItem, ByVal result As ArrayList)
        For Each child As IPortalItem In parent.Children(PortalItemState.Active)
            If child.Value("DataField") <> "" Then result.Add(child)
            AddFieldItems(child, result)
        Next
    End Sub

    ''' <summary>
    ''' Creates the item in this item's repository and attaches it here. A name the repository
    ''' already holds gets its next free index (items loaded from a file are made by CreateItem).
    ''' </summary>
    Public Overridable Function CreateChildItem(ByVal Name As String) As IPortalItem Implements IPortalItem.CreateChildItem
        Dim child As IPortalItem = Repository.CreateItem(Name)
        If TypeOf Repository Is PortalItemRepositoryBase Then child.ItemName = "" : child.ItemName = CType(Repository, PortalItemRepositoryBase).GetUniqueName(child, Name)
        AttachChild(child)
        Return child
    End Function

    ''' <summary>
    ''' Subclasses add the item to their child list, then call this.
    ''' </summary>
    Public Overridable Sub AttachChild(ByVal Item As IPortalItem) Implements IPortalItem.AttachChild
        Item.ItemParent = Me
        RaiseEvent ChildAdded(Me, New PortalItemEventArgs(Item))
    End Sub

    Public Overridable Sub DetachChild(ByVal Item As IPortalItem) Implements IPortalItem.DetachChild
        If Item.ItemParent Is Me Then Item.ItemParent = Nothing
        RaiseEvent ChildDeleted(Me, New PortalItemEventArgs(Item))
    End Sub

#End Region

#Region "Lifecycle"

    Public Overridable Property IsNew() As Boolean Implements IPortalItem.IsNew
        Get
            Return m_isNew
        End Get
        Set(ByVal Value As Boolean)
            m_isNew = Value
        End Set
    End Property

    Public Overridable Property IsChanged() As Boolean Implements IPortalItem.IsChanged
        Get
            Return m_isChanged
        End Get
        Set(ByVal Value As Boolean)
            m_isChanged = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the item through its repository. Failures are not thrown: they are reported through
    ''' SaveFailed (SaveError), as the repositories report theirs.
    ''' </summary>
    Public Overridable Sub Save() Implements IPortalItem.Save
        RaiseEvent Saving(Me, New PortalItemEventArgs(Me))
        Dim result As IPortalItemRepository.SaveResults = IPortalItemRepository.SaveResults.Success
        Try
            If Repository IsNot Nothing Then result = Repository.SaveItem(Me)
        Catch ex As Exception
            SaveError(ex)
            Return
        End Try
        If result <> IPortalItemRepository.SaveResults.Failure Then
            m_isNew = False
            m_isChanged = False
            RaiseEvent Saved(Me, New PortalItemEventArgs(Me))
        End If
    End Sub

    ''' <summary>
    ''' Removes the item (and its children) from its repository, which stores the removal.
    ''' </summary>
    Public Overridable Sub Delete() Implements IPortalItem.Delete
        If Repository IsNot Nothing Then Repository.DetachItem(Me)
    End Sub

    Public Overridable Sub Change() Implements IPortalItem.Change
        m_isChanged = True
        RaiseEvent Changed(Me, New PortalItemEventArgs(Me))
    End Sub

    Public Overridable Sub SaveError(ByVal ex As Exception) Implements IPortalItem.SaveError
        RaiseEvent SaveFailed(Me, New PortalItemErrorEventArgs("Notice_WriteError", Me, ex))
    End Sub

    Public Overridable Sub PerformAction(ByVal Name As String) Implements IPortalItem.PerformAction
        RaiseEvent Action(Me, New PortalItemActionEventArgs(Me, Name))
    End Sub

    ''' <summary>
    ''' Loads the item's pane (its ItemPaneClass or that of a class it inherits from) with the
    ''' given context, which becomes the pane's context.
    ''' </summary>
    Public Function LoadControl(ByVal parentContext As PortalData.DataContext, _
                                Optional ByVal p As Page = Nothing, _
                                Optional ByVal parentCtrl As Control = Nothing, _
                                Optional ByVal dataItem As IPortalItem = Nothing) As Object Implements IPortalItem.LoadControl
        Dim context As PortalData.DataContext = parentContext
        If context Is Nothing OrElse context.Item IsNot Me Then
            context = New PortalData.DataContext(parentContext, Me, dataItem)
        ElseIf dataItem IsNot Nothing Then
            context.DataItem = dataItem
        End If
        Return PortalItemHelper.LoadControl(context, parentCtrl, p)
    End Function

#End Region

    ''' <summary>
    ''' Items sort by ItemOrder, then by name.
    ''' </summary>
    Public Overridable Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim other As IPortalItem = TryCast(obj, IPortalItem)
        If other Is Nothing Then Return 1
        Dim result As Integer = ItemOrder.CompareTo(other.ItemOrder)
        If result = 0 Then result = String.Compare(ItemName, other.ItemName, StringComparison.OrdinalIgnoreCase)
        Return result
    End Function

End Class
