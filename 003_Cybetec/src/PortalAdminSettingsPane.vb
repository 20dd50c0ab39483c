' Provides an ASP.NET control for editing the settings of a portal item chosen through a session
' selector. DataBind resolves the item, or falls back to the site's AdminItem, and copies it into
' a clone held in an in-memory repository. The field table edits only that clone. The fields come
' from a hidden PortalPane built around the clone, are grouped into tabs by their parent
' FieldGroup, and are filtered to the current group. Between requests the clone, the group list
' and the current group are kept in view state. Save and Apply copy the clone back onto the real
' item and save it, while Save, Cancel and Delete also set the item selector to "0".
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PortalData
Imports PortalItem.FieldDescriptor

<PortalPane.PortalPaneBlockTypeAttribute(), PortalPane.PortalAjaxUpdatePane()>
Friend Class PortalAdminSettingsPane
	Inherits UserControl
    Implements IPortalItemControl, IPortalAdminableControl, IPostBackDataHandler



    ''' <summary>
    ''' Descriptors for the two selector-choice fields this pane offers about itself in
    ''' AdminFieldsFor; the pane item values they edit, "ItemSelector" and "LastTabSelector", are
    ''' read back in the PaneContext setter to find the session selectors.
    ''' </summary>
    Public Shared DataValuesItemChoiceSelector As New FieldDescriptor(FieldGroups.DataValues, "Item Choice Selector", 100)
    Public Shared DataValuesLastTabSelector As New FieldDescriptor(FieldGroups.DataValues, "Last Tab Selector", 100)

    ''' <summary>
    ''' Descriptors for the pane's own boolean options; HideDelete is read in CreateChildControls,
    ''' and the other three shape the field type mask in GetAdminFieldList.
    ''' </summary>
    Public Shared DataOptionsHideDelete As New FieldDescriptor(FieldGroups.DataOptions, "Hide Delete", 100)
    Public Shared DataOptionsHideAppearance As New FieldDescriptor(FieldGroups.DataOptions, "Hide Appearance", 100)
    Public Shared DataOptionsHideGeneral As New FieldDescriptor(FieldGroups.DataOptions, "Hide General", 100)
    Public Shared DataOptionsHideSecurity As New FieldDescriptor(FieldGroups.DataOptions, "Hide Security", 100)

    ''' <summary>
    ''' Edits the clone's fields; its ItemUpdated event runs OnItemChanged, which rebuilds the field
    ''' list after each edit.
    ''' </summary>
    Protected WithEvents AdminFieldTable As New PortalFieldTable
    Protected adminFieldList As ArrayList

    ''' <summary>
    ''' Session selector whose value names the edited item, either as a numeric ID or as a qualified
    ''' name; its SelectorChanged event rebinds the pane, and writing "0" moves the pane off the
    ''' item.
    ''' </summary>
    Protected WithEvents m_adminItemSelector As PortalSelector
    ''' <summary>
    ''' Session selector that remembers the last chosen group; CurrentSettingGroup writes through to
    ''' it, and its SelectorChanged event switches the shown group.
    ''' </summary>
    Protected WithEvents m_adminLastGroupSelector As PortalSelector

    ''' <summary>
    ''' Created lazily by EnsureTabPane, because AdminFieldsFor, OnLoad and CreateChildControls all
    ''' need it and any of them may run first.
    ''' </summary>
    Private WithEvents TabPane As PortalSettingsTabPane

    ''' <summary>
    ''' m_settingsItem is the real item, and m_settingsItemClone is the copy that all edits go to
    ''' until Save or Apply. m_currentSettingGroup holds the name of the shown tab and stays ""
    ''' until a group is chosen.
    ''' </summary>
    Private m_context As DataContext
    Private m_settingsItem As IPortalItem
    Private m_settingsItemClone As IPortalItem = Nothing
    Private m_currentSettingGroup As String = ""

    ''' <summary>
    ''' Parent groups found in the latest field list, in sorted order; the tab pane reads it to
    ''' build its tabs, and it is kept in view state slot 3.
    ''' </summary>
    Protected m_settingsGroups As IList = Nothing

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' CODEGEN: This method call is required by the Web Form Designer
        ' Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Created in CreateChildControls on every request with view state off, and rendered by hand in
    ''' Render's button row.
    ''' </summary>
    Private WithEvents AdminDone As ImageTextButton
    Private WithEvents AdminApply As ImageTextButton
    Private WithEvents AdminCancel As ImageTextButton
    Private WithEvents AdminRemove As ImageTextButton

    Private FieldTablePlaceHolder As System.Web.UI.WebControls.PlaceHolder

    Private TabsPlaceHolder As System.Web.UI.WebControls.PlaceHolder

    ''' <summary>
    ''' Wraps the field table placeholder so the field area scrolls vertically; its scroll position
    ''' is reset to the top whenever the group changes.
    ''' </summary>
    Private Scroller As PortalScrollableCtrl

    ''' <summary>
    ''' Setting the context also hands it to the field table and re-resolves both selectors.
    ''' </summary>
    Public Overridable Property PaneContext() As DataContext Implements IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As DataContext)
            m_context = Value
            AdminFieldTable.PaneContext = Value
            If Not Value Is Nothing Then
                ' The selectors are found by names stored on the pane's own item, so the pane's
                ' configuration decides which session selectors it follows. Because both fields
                ' are WithEvents, assigning them moves the SelectorChanged handlers to the new
                ' selectors.
                m_adminItemSelector = Value.SessionContext.Selectors.Item(m_context.Item.Value("ItemSelector"))
                m_adminLastGroupSelector = Value.SessionContext.Selectors.Item(Value.Item.Value("LastTabSelector"))

            Else
                ' Clearing the fields also detaches the SelectorChanged handlers.
                m_adminItemSelector = Nothing
                m_adminLastGroupSelector = Nothing
            End If
        End Set
    End Property


    ''' <summary>
    ''' Builds the fields that configure this pane itself rather than the edited item. The tab
    ''' pane's own fields come first, followed by the two selector choices and the four hide flags.
    ''' </summary>
    Private ReadOnly Property AdminFieldsFor(ByVal context As DataContext) As System.Collections.ArrayList Implements IPortalAdminableControl.GetAdminFieldList
        Get
            Dim fields As New ArrayList

            ' The tab pane may not exist yet if this runs before OnLoad or CreateChildControls.
            EnsureTabPane()
            fields.AddRange(TabPane.GetAdminFieldList(context))

            fields.Add(New PortalFieldSelectorChoice(context.Item, "ItemSelector", DataValuesItemChoiceSelector, context, True))
            fields.Add(New PortalFieldSelectorChoice(context.Item, "LastTabSelector", DataValuesLastTabSelector, context, True))

            fields.Add(New PortalFieldBoolean(context.Item, "HideDelete", DataOptionsHideDelete, False, False, False))
            fields.Add(New PortalFieldBoolean(context.Item, "HideAppearance", DataOptionsHideAppearance, False, False, False))
            fields.Add(New PortalFieldBoolean(context.Item, "HideGeneral", DataOptionsHideGeneral, False, False, False))
            fields.Add(New PortalFieldBoolean(context.Item, "HideSecurity", DataOptionsHideSecurity, False, False, False))

            Return fields
        End Get
    End Property

    ''' <summary>
    ''' Always reports no change.
    ''' </summary>
    Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
        Return False
    End Function

    Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements System.Web.UI.IPostBackDataHandler.LoadPostData


    End Function

    Sub RaisePostDataChangedEvent() Implements System.Web.UI.IPostBackDataHandler.RaisePostDataChangedEvent


    End Sub

    ''' <summary>
    ''' Builds the editing fields for the clone through a hidden PortalPane that produces the same
    ''' admin fields as a real pane would. When the item has a parent, the parent's control is
    ''' loaded first and serves as the pane's parent. If resetDataCollection is set, the cached
    ''' repository data for the clone is released before the fields are read, as OnItemChanged
    ''' requests after each edit.
    ''' </summary>
    Public ReadOnly Property GetAdminFieldList(Optional ByVal resetDataCollection As Boolean = False) As ArrayList
        Get

            '' load fields (so we now the first and last fields to avoid separator lines)
            Dim realParentControl = Nothing

            'test to see if parent has ! if not it gets the default settings for this item/pane type !
            Dim itemnohelper As New TextBox

            ' The parent's control is loaded in a context whose related repository is the real
            ' item's repository, then hidden below; it is only a host for the pane.
            If Me.SettingItem.ItemParent IsNot Nothing Then

                ' correct context !

                Dim parentContext As New DataContext(PaneContext, Me.SettingItem.ItemParent, Nothing, Nothing)
                parentContext.RelatedRepository = SettingItem.Repository
                realParentControl = Me.SettingItem.ItemParent.LoadControl(parentContext, Page, Nothing, Nothing)

            End If

            ' The clone's context carries the real item's repository as its related repository,
            ' just as the parent context does.
            Dim loadContext As New DataContext(PaneContext, SettingItemClone, Nothing, Nothing)
            loadContext.RelatedRepository = SettingItem.Repository

            ' correct context !
            Dim pp As New PortalPane(realParentControl, loadContext, ISubLayoutPane.ShowModeTypes.SHOW_DETAIL, PortalFieldTypes.All)
            ' This pane exists only to produce fields and must not render.
            pp.Visible = False

            If realParentControl IsNot Nothing Then
                If TypeOf realParentControl Is Control Then
                    CType(realParentControl, Control).Visible = False
                End If
                ' The clone takes the real item's parent only when a parent control was loaded, so
                ' that it matches the hierarchy the pane was built in.
                SettingItemClone.ItemParent = SettingItem.ItemParent
            End If

            ' Fields are read through this context, which is tied to pp.SubPane. The option mask
            ' set next always includes Actions. If General is not hidden, it adds Name (unless
            ' HideName is set), PaneClass and Title. Security is added unless hidden, and
            ' PaneStyle with PaneSize unless Appearance is hidden. For example, with only
            ' HideGeneral set, the mask is Actions, Security, PaneStyle and PaneSize.
            Dim loadedContext As New DataContext(PaneContext, SettingItemClone, pp.SubPane)
            loadedContext.RelatedRepository = SettingItem.Repository

            'preset some field options to prevent confusion of fields which are not shown because of hidden fields or the settings item being the same
            pp.Options = PortalFieldTypes.Actions Or IIf(m_context.Item.ItemSettings.GetBooleanSetting("HideGeneral"), 0, IIf(m_context.Item.ItemSettings.GetBooleanSetting("HideName"), 0, PortalFieldTypes.Name) Or PortalFieldTypes.PaneClass Or PortalFieldTypes.Title) Or IIf(m_context.Item.ItemSettings.GetBooleanSetting("HideSecurity"), 0, PortalFieldTypes.Security) Or IIf(m_context.Item.ItemSettings.GetBooleanSetting("HideAppearance"), 0, PortalFieldTypes.PaneStyle Or PortalFieldTypes.PaneSize)

            If resetDataCollection Then
                ' Done after the mask is set and before the fields are read, so the read starts
                ' from fresh data.
                PortalData.DataCollection.ReleaseCachedRepository(SettingItemClone, loadedContext)
            End If

            Dim fieldlist As ArrayList = pp.GetAdminFieldList(loadedContext)

            ' reset; the parent keeps its context, as its fields for the item (a menu's Copy) act
            ' through it when clicked
            pp.PaneContext = Nothing

            Return fieldlist
        End Get
    End Property


    Public Property SettingItem() As IPortalItem
        Get
            Return m_settingsItem
        End Get
        Set(ByVal settingsitem As IPortalItem)
            m_settingsItem = settingsitem
        End Set
    End Property

    Public Property SettingItemClone() As IPortalItem
        Get
            Return m_settingsItemClone
        End Get
        Set(ByVal clone As IPortalItem)
            m_settingsItemClone = clone
        End Set
    End Property

    ''' <summary>
    ''' The setter also writes the name into the last-group selector, so the choice survives a later
    ''' DataBind, which reads the group back from that selector when it is empty.
    ''' </summary>
    Public Property CurrentSettingGroup() As String
        Get
            Return m_currentSettingGroup
        End Get
        Set(ByVal groupname As String)
            m_currentSettingGroup = groupname
            m_adminLastGroupSelector.Value = groupname

        End Set
    End Property


    ''' <summary>
    ''' Restores the five slots written by SaveViewState: the qualified name of the real item, the
    ''' clone's XML, the current group, the group list and the clone's ItemID. The clone is imported
    ''' into a new memory repository linked the same way as in DataBind. If the real item can no
    ''' longer be resolved, the clone stays Nothing, and OnLoad then rebinds.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal viewstate As Object)
        If Not viewstate Is Nothing Then
            Dim settings() As Object = CType(viewstate, Object())

            SettingItem = PaneContext.GetQualifiedItem(CType(settings(0), String))
            If Not SettingItem Is Nothing Then
                Dim repository As IPortalItemRepository = New PortalItemRepositoryMemory
                repository.RelatedRepositories.Add(SettingItem.Repository.RelatedRepositories)
                repository.SiteInfo = SettingItem.Repository.SiteInfo 'fixes some 507 error !

                ' The group field is set directly here, so the last-group selector is not written
                ' while view state loads.
                SettingItemClone = PortalItemHelper.ImportFromXMLText(repository, Nothing, CType(settings(1), String), False, Inheritance.ConnectParent)
                m_currentSettingGroup = CType(settings(2), String)
                m_settingsGroups = CType(settings(3), IList)
                ' The ItemID is restored from its own slot after the import.
                SettingItemClone.ItemID = CType(settings(4), Integer)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing unless both the item and its clone exist, so the next post back starts
    ''' without a clone and OnLoad calls DataBind.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        If Not SettingItem Is Nothing AndAlso Not SettingItemClone Is Nothing Then
            Dim viewstate(4) As Object
            viewstate(0) = PaneContext.GetQualifiedName(SettingItem)
            viewstate(1) = PortalItemHelper.ExportToXMLText(SettingItemClone, False, True)
            viewstate(2) = CurrentSettingGroup
            viewstate(3) = m_settingsGroups
            viewstate(4) = SettingItemClone.ItemID

            Return viewstate
        End If
        Return Nothing
    End Function

    Protected Property SettingGroups() As IList
        Get
            Return m_settingsGroups
        End Get
        Set(ByVal grouplist As IList)
            m_settingsGroups = grouplist
        End Set
    End Property

    ''' <summary>
    ''' After a field edit, this rebuilds the list from the clone with the cache reset. It
    ''' recomputes the groups, which may move the current group to the first one if that group
    ''' vanished, filters the list to the current group and gives it to the table.
    ''' </summary>
    Public Sub OnItemChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AdminFieldTable.ItemUpdated
        AdminFieldTable.Item = SettingItem

        Dim newFieldList As ArrayList = GetAdminFieldList(True)
        UpdateGroupList(newFieldList) 'update the settings groups
        FieldDescriptor.FilterByGroup(newFieldList, CurrentSettingGroup) ' show only fields of the current setting group

        AdminFieldTable.FieldList = newFieldList

        PortalPane.Update(Me)
    End Sub

    ''' <summary>
    ''' A tab action named after its group; performing it switches the pane to that group, but a
    ''' check-only call does nothing.
    ''' </summary>
    Private Class PortalSettingsTabAction
        Inherits PortalAction

        Public SettingsPane As PortalAdminSettingsPane

        Public Sub New(ByVal SettingsPane As PortalAdminSettingsPane, ByVal settingGroupName As String)
            MyBase.New(settingGroupName, Nothing)
            Me.SettingsPane = SettingsPane
        End Sub

        ''' <summary>
        ''' Every group tab is always offered.
        ''' </summary>
        Public Overrides Function ActionExists(ByVal context As DataContext) As Boolean
            Return True
        End Function

        Public Overrides Sub PerformAction(ByVal context As DataContext, Optional ByVal collection As DataCollection = Nothing, Optional ByVal checkOnly As Boolean = False, Optional ByRef preventAsync As Boolean = False)
            If Not checkOnly Then
                SettingsPane.ChangeSelectedGroup(Name)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' A tab strip without content whose tabs are generated from the pane's SettingGroups each time
    ''' items are requested; adding tabs is not supported, since AddTab returns Nothing.
    ''' </summary>
    Private Class PortalSettingsTabPane
        Inherits PortalTabPane

        Public SettingsPane As PortalAdminSettingsPane


        Public Sub New(ByVal SettingsPane As PortalAdminSettingsPane, ByVal context As DataContext)
            Me.SettingsPane = SettingsPane
            MyBase.PaneContext = context
            ShowContents = False
        End Sub


        Protected Overrides Function AddTab(ByVal context As DataContext) As IPortalItem
            Return Nothing
        End Function

        ''' <summary>
        ''' Adds one selectable item per group and marks an item active when its name equals the
        ''' current group. It returns whether any item is active, and returns False without adding
        ''' items when there are no groups. For example, with groups General and Security and
        ''' "Security" as the current group, two items are added, the second is active, and the
        ''' result is True.
        ''' </summary>
        Protected Overrides Function GetItems(ByVal context As DataContext, ByVal paneItem As IPortalItem, ByVal items As System.Collections.IList) As Boolean
            Dim hasactiveitem As Boolean = False
            Dim settinggroups As IList = SettingsPane.SettingGroups
            If settinggroups Is Nothing Then
                Return False
            End If

            ' Each element is cast to FieldGroup, which holds because UpdateGroupList stores
            ' ParentGroup objects.
            For Each group As FieldGroup In settinggroups
                Dim settinggroupitem As New PortalSelectableItem
                With settinggroupitem
                    .Title = group.GroupName
                    .Item = paneItem
                    .Action = New PortalSettingsTabAction(SettingsPane, group.GroupName)
                    .Context = context
                    .Active = (SettingsPane.CurrentSettingGroup = group.GroupName)
                    If .Active Then
                        hasactiveitem = True
                    End If
                End With
                items.Add(settinggroupitem)

            Next

            Return hasactiveitem
        End Function

    End Class

    Private Sub EnsureTabPane()
        If Me.TabPane Is Nothing Then
            TabPane = New PortalSettingsTabPane(Me, PaneContext)
        End If

    End Sub

    ''' <summary>
    ''' Sorts the field list in place by group, then records a field's parent group whenever its
    ''' name differs from the previous field's. The group list is therefore free of repeats only
    ''' when the sort keeps the fields of a parent group together. The starting name "_Nothing"
    ''' makes the first field's group always count as new.
    ''' </summary>
    Protected Sub UpdateGroupList(ByVal fieldlist As System.Collections.IList)
        Dim relevantgroups As New ArrayList


        ' Fieldlist is never nothing (only empty ?)
        Dim groupname As String = "_Nothing"
        Dim currentgroupexists As Boolean = False
        FieldDescriptor.SortByGroup(CType(fieldlist, ArrayList))
        For Each fieldbase As PortalFieldBase In fieldlist
            ' Button fields act on the real item instead of the clone.
            If TypeOf fieldbase Is PortalFieldButton Then
                fieldbase.Item = SettingItem
            End If


            'This generates a list of relevant groups wich can be used as a tablist to select a specific group of fields to display
            If fieldbase.FieldDescription.Group.ParentGroup.GroupName <> groupname Then
                relevantgroups.Add(fieldbase.FieldDescription.Group.ParentGroup)
                groupname = fieldbase.FieldDescription.Group.ParentGroup.GroupName
                If groupname = CurrentSettingGroup Then
                    currentgroupexists = True
                End If
            End If
        Next

        SettingGroups = relevantgroups

        ' If the current group is not among those found, the first found group becomes current;
        ' the setter also stores it in the last-group selector. For example, with groups A and B
        ' found and C current, the current group becomes A. An empty field list leaves the current
        ' group unchanged.
        If Not currentgroupexists AndAlso (relevantgroups.Count > 0) Then
            CurrentSettingGroup = CType(relevantgroups.Item(0).GroupName, String) 'First
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the table from scratch for the current item and group, and empties it when no item
    ''' is bound. If GetAdminFieldList returns Nothing, the table is left as it was.
    ''' </summary>
    Protected Sub FillFieldTable()
        If SettingItem IsNot Nothing Then
            Dim fieldlist As ArrayList = GetAdminFieldList()
            If fieldlist Is Nothing Then
                Exit Sub
            End If

            UpdateGroupList(fieldlist)

            FillFieldList(SettingItem, fieldlist, CurrentSettingGroup)

        Else
            AdminFieldTable.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Filtering is done in place by CurrentSettingGroup, while ShowSingleGroup takes the
    ''' settinggroup argument; FillFieldTable passes CurrentSettingGroup, so both agree.
    ''' </summary>
    Sub FillFieldList(ByVal settingitem As IPortalItem, ByVal fieldlist As ArrayList, ByVal settinggroup As String)
        FieldDescriptor.FilterByGroup(fieldlist, CurrentSettingGroup)

        AdminFieldTable.Item = settingitem
        AdminFieldTable.ShowSingleGroup = settinggroup
        AdminFieldTable.FieldList = fieldlist
        AdminFieldTable.BuildFieldsTable(True)

    End Sub

    ''' <summary>
    ''' Called by a tab's action. The table is updated before it is refilled, just as Save and Apply
    ''' update it before copying the clone, so values entered on the old tab are taken in first.
    ''' </summary>
    Public Sub ChangeSelectedGroup(ByVal groupname As String)
        EnsureChildControls()
        AdminFieldTable.Update()

        CurrentSettingGroup = groupname
        FillFieldTable()
        Scroller.ScrollValueY = 0
        PortalPane.Update(Me)
    End Sub

    ''' <summary>
    ''' Resolves the edited item from the item selector: a numeric value is looked up by ID, and any
    ''' other value by qualified name. If neither finds an item, the site's AdminItem is used. A
    ''' fresh clone is then built, so any edits held in an earlier clone are dropped.
    ''' </summary>
    Public Overrides Sub DataBind()
        ' Cleared first, so that a failed lookup does not leave the previous item in place.
        SettingItem = Nothing

        If Not PaneContext Is Nothing AndAlso Not PaneContext.Site Is Nothing Then

            Dim selectorvalue As Object = m_adminItemSelector.Value
            If Not selectorvalue Is Nothing AndAlso IsNumeric(selectorvalue) Then
                ' The value "0" written by Save, Cancel and Delete is numeric and is looked up
                ' here by ID; if that finds no item, the fallback below applies.
                SettingItem = PaneContext.Site.SiteItems.ItemByID(CType(selectorvalue, Integer))
            ElseIf Not selectorvalue Is Nothing Then
                SettingItem = PaneContext.GetQualifiedItem(CType(selectorvalue, String))
            End If


            ' if no item selected, show Value of AdminItem
            If SettingItem Is Nothing Then
                SettingItem = PaneContext.Site.AdminItem
            End If

        End If

        ' Without a site or an item, nothing is bound, and Render writes nothing.
        If SettingItem Is Nothing Then
            Return
        End If


        'clone item
        Dim repository As IPortalItemRepository = New PortalItemRepositoryMemory
        repository.RelatedRepositories.Add(SettingItem.Repository.RelatedRepositories)

        ' The clone lives in its own memory repository linked to the real item's related
        ' repositories, so edits reach the real item only when Save or Apply copies them back.
        SettingItemClone = New PortalItemSimple(repository)
        ' The destination comes first in Clone, so here the real item is copied into the clone;
        ' the name and ID are copied separately afterwards.
        PortalItemHelper.Clone(SettingItemClone, SettingItem, Inheritance.ConnectParent)
        SettingItemClone.ItemID = SettingItem.ItemID
        SettingItemClone.ItemName = SettingItem.ItemName
        ' get settings for current tab

        If CurrentSettingGroup = "" Then
            ' An empty group is restored from the last-group selector, which keeps the tab chosen
            ' before a rebind.
            CurrentSettingGroup = CType((m_adminLastGroupSelector.Value), String)
        End If

        ' On a first build, CreateChildControls fills the table itself; otherwise the table is
        ' refilled here. Either way it is filled once.
        If Not ChildControlsCreated Then
            EnsureChildControls()

        Else
            FillFieldTable()
        End If

        PortalPane.Update(Me)
    End Sub

    Private Sub AdminSelector_Change(ByVal sender As Object, ByVal args As IPortalSelectable.SelectorChangedEventArgs) Handles m_adminItemSelector.SelectorChanged
        DataBind()
    End Sub


    ''' <summary>
    ''' The field is set directly instead of through CurrentSettingGroup, so the value is not
    ''' written back to the selector that raised this event.
    ''' </summary>
    Private Sub LastGroupSelector_Change(ByVal sender As Object, ByVal args As IPortalSelectable.SelectorChangedEventArgs) Handles m_adminLastGroupSelector.SelectorChanged
        EnsureChildControls()

        If m_currentSettingGroup <> args.Value Then
            m_currentSettingGroup = CType(args.Value, String)

            FillFieldTable()
            Scroller.ScrollValueY = 0

        End If
    End Sub


    ''' <summary>
    ''' Builds the tab placeholder, the scroller around the field table placeholder and the four
    ''' buttons, then fills the table only after it is in the control tree. Render places these
    ''' controls itself instead of relying on their order here.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        MyBase.CreateChildControls()

        EnsureTabPane()

        ' copy form it to ourself
        TabsPlaceHolder = New System.Web.UI.WebControls.PlaceHolder
        TabsPlaceHolder.ID = "Tabs"
        TabsPlaceHolder.Controls.Add(TabPane)

        Controls.Add(TabsPlaceHolder)

        Scroller = New PortalScrollableCtrl
        Scroller.ID = "Sc"
        Scroller.ScrollY = True
        FieldTablePlaceHolder = New System.Web.UI.WebControls.PlaceHolder
        FieldTablePlaceHolder.ID = "FT"
        Scroller.Controls.Add(FieldTablePlaceHolder)

        Controls.Add(Scroller)

        AdminDone = New ImageTextButton
        AdminDone.ID = "Ok"
        ' All four buttons are rebuilt with fixed text on every request, so they keep no view
        ' state.
        AdminDone.EnableViewState = False
        AdminDone.Text = "Save"
        AdminDone.ImageUrl = "~/Styles/Standard/Layout/Icons/disk_blue.gif"
        Controls.Add(AdminDone)

        AdminApply = New ImageTextButton
        AdminApply.ID = "Ap"
        AdminApply.EnableViewState = False
        AdminApply.Text = "Apply"
        AdminApply.ImageUrl = "~/Styles/Standard/Layout/Icons/check2.gif"
        Controls.Add(AdminApply)

        AdminCancel = New ImageTextButton
        AdminCancel.ID = "No"
        AdminCancel.EnableViewState = False
        AdminCancel.Text = "Cancel"
        AdminCancel.ImageUrl = "~/Styles/Standard/Layout/Icons/delete2.gif"
        Controls.Add(AdminCancel)

        AdminRemove = New ImageTextButton
        AdminRemove.ID = "Dl"
        AdminRemove.EnableViewState = False
        AdminRemove.Text = "Delete"
        AdminRemove.ImageUrl = "~/Styles/Standard/Layout/Icons/garbage.gif"
        ' The pane item's HideDelete setting hides the button, and an invisible control writes
        ' nothing even though Render still calls it.
        AdminRemove.Visible = Not m_context.Item.ItemSettings.GetBooleanSetting("HideDelete")

        Controls.Add(AdminRemove)


        AdminFieldTable.ID = "AdminFieldTable"
        FieldTablePlaceHolder.Controls.Add(AdminFieldTable)

        FillFieldTable()

    End Sub

    ''' <summary>
    ''' Adds a confirm prompt with the item name encoded by JavaScriptStringEncode; when the user
    ''' declines, the click handler returns false and the link's post back is not followed.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        MyBase.OnPreRender(e)
        If Not SettingItem Is Nothing Then
            AdminRemove.Attributes("onclick") = "javascript: return window.confirm('Delete \""" + System.Web.HttpUtility.JavaScriptStringEncode(SettingItem.ItemName) + "\"": Are you sure?' );"
        End If

    End Sub


    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        EnsureTabPane()

        ' This compares object identity. The pane is bound only when no clone was restored from
        ' view state, and then unless it already shows the site's AdminItem.
        If SettingItemClone Is Nothing AndAlso Not DirectCast(SettingItem, Object) Is DirectCast(PaneContext.Site.AdminItem, Object) Then
            DataBind()
        Else
            ' Here the clone came from view state, or the AdminItem is already shown, so only the
            ' child controls are built, and building them fills the table.
            EnsureChildControls()
        End If


    End Sub

    ''' <summary>
    ''' Update takes the table's values into the clone. The clone is then copied onto the real item
    ''' with ConnectAll, the name is copied as DataBind does, and the item is saved and marked
    ''' changed. The edit only happens when the item is adminable.
    ''' </summary>
    Private Sub AdminDone_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AdminDone.Click
        If Not m_settingsItem Is Nothing AndAlso m_settingsItem.IsAdminable Then

            Dim oldItemName = m_settingsItem.ItemName

            AdminFieldTable.Update()

            ' The destination comes first, as in DataBind, so this writes the clone onto the real
            ' item.
            PortalItemHelper.Clone(m_settingsItem, m_settingsItemClone, Inheritance.ConnectAll)
            m_settingsItem.ItemName = m_settingsItemClone.ItemName
            m_settingsItem.Save()

            m_settingsItem.Change()

            ' Setting the selector to "0" triggers AdminSelector_Change, which rebinds and moves
            ' the pane off this item. Cancel and Delete use the same value. Apply leaves the
            ' selector alone, so editing continues. It is set before the panes reload, which
            ' dispose of this pane when it sits on the page itself.
            m_adminItemSelector.Value = "0"

            ' Panes are reloaded only when the page is a PortalSite.
            If TypeOf Page Is PortalSite Then
                CType(Page, PortalSite).LoadPanes() ' reload panes (special cases where only DB items change)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Performs the same write-back as Save but leaves the item selector alone, so the pane stays
    ''' on the item and the clone in view state still matches what was saved.
    ''' </summary>
    Private Sub AdminApply_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AdminApply.Click
        If Not m_settingsItem Is Nothing AndAlso m_settingsItem.IsAdminable Then

            Dim oldItemName = m_settingsItem.ItemName

            AdminFieldTable.Update()
            PortalItemHelper.Clone(m_settingsItem, m_settingsItemClone, Inheritance.ConnectAll)
            m_settingsItem.ItemName = m_settingsItemClone.ItemName
            m_settingsItem.Save()
            m_settingsItem.Change()

            If TypeOf Page Is PortalSite Then
                CType(Page, PortalSite).LoadPanes()
            End If


        End If
    End Sub

    ''' <summary>
    ''' Discards the edits by moving the selector off the item; the real item was never touched, so
    ''' nothing needs undoing.
    ''' </summary>
    Private Sub AdminCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AdminCancel.Click
        m_adminItemSelector.Value = "0"

    End Sub

    ''' <summary>
    ''' Checks whether the item is the current page, by comparing the "Page" selector with its name,
    ''' before detaching it from its repository. It then moves the selector off the item and, if the
    ''' deleted item was the current page, navigates to "_homepage_".
    ''' </summary>
    Private Sub AdminRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AdminRemove.Click
        If SettingItem.IsAdminable Then

            Dim delete_homepage As Boolean = (PaneContext.SessionContext.Selectors("Page").Value = SettingItem.ItemName)

            ' The table is emptied before the item is detached, so it holds no fields for the
            ' removed item.
            AdminFieldTable.Clear()
            SettingItem.Repository.DetachItem(m_settingsItem)
            SettingItem.Change()
            m_adminItemSelector.Value = "0"
            If delete_homepage Then
                PaneContext.Site.ChangePage("_homepage_", Nothing, PortalNavigateOptions.Normal)

            End If


        End If
    End Sub

    ''' <summary>
    ''' Writes the layout directly. A header row holds the icon (spanning two rows), the title and
    ''' an empty exit cell. A subtitle row holds the type and the help link. Then come the tab row,
    ''' the scrolling field row and, for adminable items only, the button row. Nothing is written
    ''' without an item.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        If Me.SettingItem Is Nothing Then
            Exit Sub
        End If

        writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties")
        writer.RenderBeginTag(HtmlTextWriterTag.Table)

        writer.RenderBeginTag(HtmlTextWriterTag.Tr)

        writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_icon")
        writer.AddAttribute(HtmlTextWriterAttribute.Rowspan, "2")
        writer.RenderBeginTag(HtmlTextWriterTag.Td)

        ' Uses the item's "Icon" value, with a default pane icon when none is set.
        writer.AddAttribute(HtmlTextWriterAttribute.Src, SettingItem.Value("Icon", "Icons/Panes/pane.gif"))
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_icon")
        writer.RenderBeginTag(HtmlTextWriterTag.Img)
        writer.RenderEndTag() 'Img
        writer.RenderEndTag() 'Td

        writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_title")
        writer.AddAttribute(HtmlTextWriterAttribute.Valign, "bottom")
        writer.RenderBeginTag(HtmlTextWriterTag.Td)
        writer.Write(SettingItem.Title)
        writer.RenderEndTag() 'Td

        writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_exitbutton")
        writer.AddAttribute(HtmlTextWriterAttribute.Align, "right")
        writer.RenderBeginTag(HtmlTextWriterTag.Td)
        writer.RenderEndTag() 'Td

        writer.RenderEndTag()

        writer.RenderBeginTag(HtmlTextWriterTag.Tr)

        writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_subtitle")
        writer.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        writer.RenderBeginTag(HtmlTextWriterTag.Td)
        ' Shows the title of the item the edited item inherits from, or "(Not Specified)" when
        ' there is none.
        If m_settingsItem.InheritsFrom Is Nothing Then
            writer.Write("Type: (Not Specified)")
        Else
            writer.Write("Type: " & SettingItem.InheritsFrom.Title)
        End If
        writer.RenderEndTag() 'Td
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_subtitle")
        writer.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        writer.RenderBeginTag(HtmlTextWriterTag.Td)

        ' The help link is written only when a topic exists for the item's type, and it passes the
        ' type, name and site of the selected item as parameters.
        If PortalHelpLink.HelpAvailable(PaneContext, "panetype." & SettingItem.InheritsFromName) Then
            writer.Write(PortalHelpLink.LinkHtml(PaneContext, "panetype." & SettingItem.InheritsFromName, _
                          New NameValue() {New NameValue("?AdminHelpTopic", "panetype." & SettingItem.InheritsFromName), _
                                           New NameValue("$AdminItemSelectedType", SettingItem.InheritsFromName), _
                                           New NameValue("$AdminItemSelectedName", SettingItem.ItemName), _
                                           New NameValue("$AdminItemSelectedSite", SettingItem.Repository.SiteInfo.QualifiedName)}, _
                        True))

        End If

        writer.RenderEndTag() 'Td
        writer.RenderEndTag() 'Tr


        writer.RenderBeginTag(HtmlTextWriterTag.Tr)
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_tabs")
        writer.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        writer.AddAttribute(HtmlTextWriterAttribute.Colspan, "3")
        writer.RenderBeginTag(HtmlTextWriterTag.Td)
        TabsPlaceHolder.RenderControl(writer)
        writer.RenderEndTag() 'Td
        writer.RenderEndTag() 'Tr

        writer.RenderBeginTag(HtmlTextWriterTag.Tr)
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_setting")
        writer.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
        writer.AddAttribute(HtmlTextWriterAttribute.Colspan, "3")
        writer.RenderBeginTag(HtmlTextWriterTag.Td)
        Scroller.RenderControl(writer)

        writer.RenderEndTag() 'Td
        writer.RenderEndTag() 'Tr



        ' The buttons sit in nested tables, one cell each, in the order Save, Apply, Cancel,
        ' Delete.
        If SettingItem.IsAdminable Then


            writer.RenderBeginTag(HtmlTextWriterTag.Tr)
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_buttons")
            writer.AddAttribute(HtmlTextWriterAttribute.Colspan, "3")
            writer.RenderBeginTag(HtmlTextWriterTag.Td)

            writer.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0")
            writer.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0")
            writer.AddAttribute(HtmlTextWriterAttribute.Border, "0")
            writer.AddAttribute(HtmlTextWriterAttribute.Width, "100%")
            writer.RenderBeginTag(HtmlTextWriterTag.Table)
            writer.RenderBeginTag(HtmlTextWriterTag.Tr)
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_buttons")
            writer.AddAttribute(HtmlTextWriterAttribute.Nowrap, Nothing)
            writer.RenderBeginTag(HtmlTextWriterTag.Td)


            writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_button")
            writer.RenderBeginTag(HtmlTextWriterTag.Table)
            writer.RenderBeginTag(HtmlTextWriterTag.Tr)

            writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_button")
            writer.RenderBeginTag(HtmlTextWriterTag.Td)
            AdminDone.RenderControl(writer)
            writer.RenderEndTag() 'Td
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_button")
            writer.RenderBeginTag(HtmlTextWriterTag.Td)
            AdminApply.RenderControl(writer)
            writer.RenderEndTag() 'Td
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_button")
            writer.RenderBeginTag(HtmlTextWriterTag.Td)
            AdminCancel.RenderControl(writer)
            writer.RenderEndTag() 'Td
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_properties_button")
            writer.RenderBeginTag(HtmlTextWriterTag.Td)
            AdminRemove.RenderControl(writer)
            writer.RenderEndTag() 'Td
            writer.RenderEndTag() 'Tr
            writer.RenderEndTag() 'Table
            writer.RenderEndTag() 'Td
            writer.RenderEndTag() 'Tr
            writer.RenderEndTag() 'Table

            writer.RenderEndTag() 'Td
            writer.RenderEndTag() 'Tr
        End If

        writer.RenderEndTag() 'Table	

    End Sub

    ''' <summary>
    ''' A link button whose content is an image followed by a non-breaking space and its text.
    ''' </summary>
    Public Class ImageTextButton
        Inherits LinkButton

        Public ImageUrl As String = Nothing

        Protected Overrides Sub RenderContents(ByVal writer As System.Web.UI.HtmlTextWriter)
            ' ResolveUrl turns the "~/" paths set in CreateChildControls into paths relative to
            ' the application.
            writer.AddAttribute(HtmlTextWriterAttribute.Src, Page.ResolveUrl(ImageUrl))
            writer.AddAttribute(HtmlTextWriterAttribute.Align, "absmiddle")
            writer.AddAttribute(HtmlTextWriterAttribute.Border, "0")
            writer.RenderBeginTag(HtmlTextWriterTag.Img)
            writer.Write("&nbsp;")
            writer.Write(Text)
            writer.RenderEndTag()
        End Sub

    End Class


End Class
