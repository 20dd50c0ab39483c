' Declares the contracts shared by portal items, panes and containers. An item carries identity,
' parent and children, settings and role lists, lifecycle events and control loading. Settings
' storage offers typed getters and setters. List views, frames, admin field providers, toolbar
' enumeration, deferred rendering, image layers and login each get their own small interface. Two
' enums sit alongside: FieldOrder gives sort positions for fields, and FileListOptions is a bit
' set that configures a file list.
Imports System.Collections
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebParts

''' <summary>
''' The gaps of 100 leave room for values such as 50 or 150 between the named positions. Friend
''' keeps the enum inside the assembly.
''' </summary>
Friend Enum FieldOrder As Integer
    First = 0
    Standard = 100
    Last = 200
End Enum

''' <summary>
''' All members are read-only, so consumers can read the session's selector lists, item and domain
''' but cannot replace them through this interface.
''' </summary>
Public Interface IPortalSessionContext

    ReadOnly Property Selectors As PortalSelectorList
    ReadOnly Property InternalSelectors As PortalSelectorList
    ReadOnly Property SelectorsItem As IPortalItem
    ReadOnly Property SecurityDomain As PortalSites.DomainInfo

End Interface

''' <summary>
''' Inheriting IComparable means implementations define an ordering, so lists of items can be sorted
''' with the default comparer.
''' </summary>
Public Interface IPortalItem
    Inherits IComparable

    ''' <summary>
    ''' ROLE_CUSTOMIZE and ROLE_REARRANGE (3 and 4) lie past the three role lists that the integer
    ''' indexer is documented to hold.
    ''' </summary>
    Enum Roles As Integer
        ROLE_ACCESS = 0
        ROLE_EDIT = 1
        ROLE_ADMIN = 2
        ROLE_CUSTOMIZE = 3
        ROLE_REARRANGE = 4
    End Enum

    Property Repository As IPortalItemRepository
    Property ItemID As Integer
    Property ItemName As String
    Property ItemParent As IPortalItem
    Property ItemOrder As Integer
    ReadOnly Property Title As String
    Property ItemPaneClass As String
    Property InheritsFrom As IPortalItem
    Property InheritsFromName As String
    Property ItemState As PortalItemState

    Property ItemSource As Object

    '''' Urechte
    ReadOnly Property IsAccessable() As Boolean
    ReadOnly Property IsAdminable() As Boolean
    ReadOnly Property IsEditable() As Boolean
    ''' <summary>
    ''' Both take the data context plus optional selector change handlers. IsEnabled also takes the
    ''' value to fall back on, True unless given.
    ''' </summary>
    ReadOnly Property IsVisible(context As PortalData.DataContext, Optional changedHandler As IPortalSelectable.SelectorChangedEventHandler = Nothing, _
                                Optional changingHandler As IPortalSelectable.SelectorChangingEventHandler = Nothing) As Boolean
    ReadOnly Property IsEnabled(context As PortalData.DataContext, Optional changedHandler As IPortalSelectable.SelectorChangedEventHandler = Nothing, _
                                Optional changingHandler As IPortalSelectable.SelectorChangingEventHandler = Nothing, Optional defaultValue As Boolean = True) As Boolean

    ''' Lifecycle
    Property IsNew() As Boolean
    Property IsChanged() As Boolean

    ReadOnly Property ItemSettings As IPortalItemSettings

    ''' <summary>
    ''' VB picks among the three default indexers by argument count and type, so item("x") reaches a
    ''' setting by name while item(0) reaches a role list.
    ''' </summary>
    Default Property Value(ByVal settingName As String, defValue As String) As String
    Default Property Value(ByVal settingName As String) As String
    ''' <summary>
    ''' item(0), item(1) and item(2) are the access, edit and admin role lists (Roles), the same
    ''' as ItemRoles.
    ''' </summary>
    Default Property Value(ByVal which As Integer) As String
    Property ItemRoles(ByVal which As Integer) As String

    Function CreateChildItem(Name As String) As IPortalItem
    ''' <summary>
    ''' Declared without an As clause, so it returns Object and callers must cast the result.
    ''' </summary>
    Function LoadControl(ByVal parentContext As PortalData.DataContext, _
                         Optional ByVal p As Page = Nothing, _
                         Optional ByVal parentCtrl As Control = Nothing, _
                         Optional ByVal dataItem As IPortalItem = Nothing)

    Sub AttachChild(ByVal Item As IPortalItem)
    Sub DetachChild(ByVal Item As IPortalItem)

    ''' <summary>
    ''' Defaults to active items only; pass another PortalItemState to widen the list.
    ''' </summary>
    ReadOnly Property Children(Optional itemstates As PortalItemState = PortalItemState.Active) As IList
    ReadOnly Property HasChildren As Boolean
    ReadOnly Property ItemChildren(ByVal scope As eItemFilterScope) As PortalItemCollection

    Sub Save()
    Sub Delete()

    Sub Change()


    ' Shortcut Actions
    Sub PerformAction(Name As String)
    Sub SaveError(ex As Exception)

    ' Events Related to Lifecycle
    Event ChildAdded(sender As Object, piArgs As PortalItemEventArgs)
    Event ChildDeleted(sender As Object, piArgs As PortalItemEventArgs)
    Event Changed(sender As Object, piArgs As PortalItemEventArgs)
    Event Saved(sender As Object, piArgs As PortalItemEventArgs)
    Event SaveFailed(sender As Object, piArgs As PortalItemErrorEventArgs)
    Event Saving(sender As Object, piArgs As PortalItemEventArgs)

    Event Action(sender As Object, piArgs As PortalItemActionEventArgs)

End Interface

Public Interface IPortalListView
    Inherits ICommandPane

    Property Collection() As IList
    Property HighlightedItem() As IPortalItem
    Property EditingItem() As IPortalItem
    Property [Enabled]() As Boolean

    Sub DataBind()

End Interface

Public Interface IPortalFrame

    Property PageName() As String
    ReadOnly Property SiteTabContainer() As IPortalTabContainer
    ReadOnly Property SitePageContainer() As Control

End Interface

Public Interface IPortalItemSettings

    ''' <summary>
    ''' Returns whether the setting was found and passes the value out through ByRef Value.
    ''' Inherited defaults to True, so by default the lookup also covers inherited settings.
    ''' </summary>
    Function FindSetting(Name As String, ByRef Value As Object, Optional Inherited As Boolean = True, Optional culture As System.Globalization.CultureInfo = Nothing) As Boolean
    Function GetIntSetting(Name As String, DefValue As Integer) As Integer
    Function GetNumericSetting(Name As String, DefValue As Double) As Double
    Function GetBooleanSetting(Name As String, Optional DefValue As Boolean = False) As Integer
    Function GetStringSetting(Name As String, Optional DefValue As String = "") As String
    ''' <summary>
    ''' Integer and Boolean values bind to their own overloads; any other type goes to the Object
    ''' overload, which alone takes a culture.
    ''' </summary>
    Function SetSetting(ByVal Name As String, ByVal Value As Integer) As Boolean
    Function SetSetting(ByVal Name As String, ByVal Value As Boolean) As Boolean
    Function SetSetting(ByVal Name As String, ByVal Value As Object, Optional culture As System.Globalization.CultureInfo = Nothing) As Boolean
    ''' <summary>
    ''' Both parameters are ByRef, so an implementation can rewrite the name and value it is given.
    ''' </summary>
    Function CheckSetting(ByRef name As String, ByRef value As Object) As Boolean
    Sub RemoveSetting(Name As String, Optional culture As System.Globalization.CultureInfo = Nothing)
    Sub Clear()
    ''' <summary>
    ''' The names of the settings, with those of the inherited item when Inherited is set. Items
    ''' is the same list; this is the default member, as VB needs a required parameter for one.
    ''' </summary>
    Default ReadOnly Property SettingNames(ByVal Inherited As Boolean) As ICollection
    ReadOnly Property Items(Optional ByVal Inherited As Boolean = True) As ICollection
    ''' <summary>
    ''' The names of the item's own settings.
    ''' </summary>
    Function Settings() As ICollection

End Interface

''' <summary>
''' Both members work on the same item, context and setting prefix. One adds fields into a list at a
''' given index and subgroup, and the other carries out the command.
''' </summary>
Public Interface IPortalItemRepositoryCMDProvider
    Sub AddCMDFields(fieldlist As System.Collections.IList, item As IPortalItem, context As PortalData.DataContext, settingPrefix As String, fieldsubgroup As FieldSubGroup, fieldIndex As Integer)
    Sub ExecuteCMD(item As IPortalItem, context As PortalData.DataContext, settingPrefix As String)
End Interface

''' <summary>
''' Action flags use bits 0 to 10 and display flags use bits 12 to 19. Combine them with Or and
''' test them with And.
''' </summary>
Public Enum FileListOptions As Integer
    ''' <summary>
    ''' Example: AllowSelectFile Or ShowFileList is 1 + 16384 = 16385, and (opts And
    ''' AllowUploadFile) &lt;&gt; 0 tests whether uploads are allowed.
    ''' </summary>
    AllowSelectFile = 1 << 0
    AllowChangePath = 1 << 1
    AllowChangeArea = 1 << 2
    AllowUploadFile = 1 << 3
    AllowDeleteFile = 1 << 4
    AllowPasteFile = 1 << 5
    AllowSearch = 1 << 6
    AllowRenameFile = 1 << 7
    AllowCreateFolder = 1 << 8
    ''' <summary>
    ''' Alias for the same bit 8 (256), so testing either name gives the same answer and All counts
    ''' it once.
    ''' </summary>
    AllowNewFolder = AllowCreateFolder
    AllowMakeShared = 1 << 9
    AllowMakeCommonMedia = 1 << 10

    ''' <summary>
    ''' Bit 11 (2048) stays unused between the action and display groups.
    ''' </summary>
    ShowAreas = 1 << 12
    ShowPath = 1 << 13
    ShowFileList = 1 << 14
    ShowFilename = 1 << 15

    ' Display modifiers, not part of All.
    HideRoot = 1 << 16
    ''' <summary>
    ''' Passing All leaves HideRoot, HideMenu, FullPath and FullUrl clear, so they must be added
    ''' with Or. For example, All Or HideMenu = 63487 + 131072 = 194559.
    ''' </summary>
    HideMenu = 1 << 17
    FullPath = 1 << 18
    FullUrl = 1 << 19

    ''' <summary>
    ''' Starting from 0 lets every flag line begin with Or. All equals 2047 + 61440 = 63487, and
    ''' a new flag must also be added here to be included.
    ''' </summary>
    All = 0 _
         Or AllowSelectFile _
         Or AllowChangePath _
         Or AllowChangeArea _
         Or AllowUploadFile _
         Or AllowDeleteFile _
         Or AllowPasteFile _
         Or AllowSearch _
         Or AllowRenameFile _
         Or AllowCreateFolder _
         Or AllowMakeShared _
         Or AllowMakeCommonMedia _
         Or ShowFileList _
         Or ShowPath _
         Or ShowAreas _
         Or ShowFilename
End Enum

Public Interface IPortalItemRepositoryTyped

    ReadOnly Property GetCommonTypes() As IList

End Interface

''' <summary>
''' RaiseCommand lets code outside the implementing class trigger the Command event, since a VB
''' event can be raised only by its declaring class.
''' </summary>
Public Interface IPortalCommandItem

#Region "Methods"

    Sub RaiseCommand(args As ICommandPane.CommandEventArgs)

#End Region

#Region "Events"

    Event Command(sender As Object, args As ICommandPane.CommandEventArgs)

#End Region

End Interface

Public Interface IPortalAdminableControl

    ''' <summary>
    ''' The pane's admin fields. Default, as PortalPane reads it with
    ''' CType(pane, IPortalAdminableControl)(context).
    ''' </summary>
    Default ReadOnly Property GetAdminFieldList(context As PortalData.DataContext) As ArrayList

#Region "Methods"

    Function AdminChanged() As Boolean

#End Region

End Interface

Public Interface IPortalAdminableContainer

    ''' <summary>
    ''' The admin fields the container adds for one contained item. Default, as PortalPane reads
    ''' it with CType(container, IPortalAdminableContainer)(item, context).
    ''' </summary>
    Default ReadOnly Property GetSubItemAdminFieldList(item As IPortalItem, context As PortalData.DataContext) As ArrayList

#Region "Methods"

    Function SubItemAdminChanged(item As IPortalItem) As Boolean

#End Region

End Interface

Public Interface IPortalAdminableToolbarControl

#Region "Methods"

    ''' <summary>
    ''' Adds to the collection passed in rather than returning a new one, so several controls can
    ''' fill one toolbar list.
    ''' </summary>
    Sub EnumerateToolbarControls(toolbarControls As PortalToolbarControlCollection)

#End Region

End Interface

Public Interface IPortalAdminableToolbarContainer

#Region "Methods"

    ''' <summary>
    ''' Same as for a single control, but the container adds toolbar controls on behalf of one child
    ''' item.
    ''' </summary>
    Sub EnumerateToolbarControlsForChild(toolbarControls As PortalToolbarControlCollection, childItem As IPortalItem)

#End Region

End Interface

Public Interface IPortalActionSite

#Region "Methods"

    ''' <summary>
    ''' Same signature as IPortalItem.PerformAction, so an action name can be passed straight
    ''' through.
    ''' </summary>
    Sub PerformAction(Name As String)

#End Region

End Interface

Public Interface IPortalDeferedRenderCtrl

#Region "Properties"

    Property DeferRender() As Boolean

#End Region

#Region "Methods"

    ''' <summary>
    ''' Takes the writer explicitly, so the caller decides when a control with DeferRender set
    ''' produces its output.
    ''' </summary>
    Sub RenderNow(writer As HtmlTextWriter)

#End Region

End Interface

Public Interface IPortalLayeredImageLayer

#Region "Methods"

    ''' <summary>
    ''' Each layer draws into the render context it is given by the layered image pane.
    ''' </summary>
    Sub RenderLayer(rc As PortalLayeredImagePane.RenderContext)

#End Region

End Interface

Public Interface IPortalAuthProvider

#Region "Methods"

    ''' <summary>
    ''' Declared without an As clause, like LoadControl, so the result is Object and its meaning is
    ''' left to the provider.
    ''' </summary>
    Function Login(context As PortalData.DataContext, UserName As String, Password As String, Remember As Boolean)

#End Region

End Interface
