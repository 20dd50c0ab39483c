' Base user control for a portal pane that builds a menu tree from its item's children. It then
' passes that tree to the subclass's RenderItems, which writes the HTML. In OnLoad it resolves an
' optional selector named by the item's "MenuSelector" value, and registers a menu action site for
' active, accessible children that have a menu action. In OnPreRender it builds the tree, marks
' items along the path to the selector's current item, and adds the markup as a literal control.
' Admin interfaces supply field lists and toolbar buttons for adding items and for copy and paste
' through the clipboard helpers. PaneContext must be set before OnLoad, since both lifecycle steps
' read its Item.
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text

<PortalPane.PortalPaneBlockType()> _
<PortalPane.PortalAjaxUpdatePane()> _
Public MustInherit Class PortalMenuPane
    Inherits UserControl
    Implements IPortalItemControl, IPortalAdminableControl, IPortalAdminableControlWithButtons, IPortalAdminableContainer, IPortalAdminableToolbarControl, ISubLayoutPane
    ''' <summary>
    ''' Menu builder used both to produce admin fields and to build the tree during rendering; one
    ''' per control instance.
    ''' </summary>
    Dim m_menu As New PortalMenu
    Dim m_context As PortalData.DataContext

    ''' <summary>
    ''' Shared descriptors in the EditClipboard group, used by the clipboard buttons; being Shared,
    ''' every pane uses the same three instances.
    ''' </summary>
    Public Shared EditClipboardPaste As New FieldDescriptor(FieldGroups.EditClipboard, "Paste", 100)
    Public Shared EditClipboardCopy As New FieldDescriptor(FieldGroups.EditClipboard, "Copy", 100)
    Public Shared EditClipboardCopyContents As New FieldDescriptor(FieldGroups.EditClipboard, "Copy Contents", 100)

    Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
            ' Assigning a context with an item also writes "MenuNoSearch" = True into that item's
            ' settings, so setting this property changes the item as a side effect.
            If PaneContext IsNot Nothing AndAlso PaneContext.Item IsNot Nothing Then
                PaneContext.Item.ItemSettings.SetSetting("MenuNoSearch", True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Menu fields come first and are built against PaneContext.Item, while the buttons use the
    ''' passed context's item. Paste is offered only when the session selector "$AdminCopyNames" has
    ''' a value, and Copy Contents is always offered.
    ''' </summary>
    Public Overridable ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As ArrayList Implements IPortalAdminableControl.GetAdminFieldList
        Get
            Dim fields As New ArrayList

            ' Admin menu items
            m_menu.GetAdminFieldList(fields, context, PaneContext.Item)

            ' Add generic clipboard items
            If context.SessionContext.Selectors("$AdminCopyNames").Value(Nothing) Is Nothing = False Then

                ' Paste
                fields.Add(New PortalFieldButton(context.Item, "Paste", EditClipboardPaste, "Styles/Standard/Layout/Icons/Paste.gif", AddressOf OnPasteClick, False, Nothing))

            End If

            ' Copy all
            fields.Add(New PortalFieldButton(context.Item, "CopyAll", EditClipboardCopyContents, "Styles/Standard/Layout/Icons/Copy.gif", AddressOf OnCopyAllClick, False, Nothing))

            Return fields
        End Get
    End Property

    ' Toolbar control
    Public Sub EnumerateToolbarControls(ByVal toolbarControls As PortalToolbarControlCollection) Implements IPortalAdminableToolbarControl.EnumerateToolbarControls
        ' "Add Item" is always offered, and its handler creates and opens a new sub item.
        toolbarControls.Add(New PortalToolbarControl("pane_new", "", "Add Item", True, AddressOf AddButton_Click, Nothing))

        ' The paste button appears only when the clipboard helper reports a paste is valid for
        ' this pane's context.
        If PortalItemHelper.IsPasteValid(PaneContext) Then
            toolbarControls.Add(New PortalToolbarControl("edit_paste", "", "", True, AddressOf OnPasteClick, Nothing))
        End If
    End Sub

    ''' <summary>
    ''' No extra admin buttons: the list is always empty.
    ''' </summary>
    Public ReadOnly Property AdminButtons(ByVal context As PortalData.DataContext) As IList Implements IPortalAdminableControlWithButtons.AdminButtons
        Get
            Dim actions As New ArrayList

            Return actions
        End Get
    End Property

    Public Sub OnCopyClick(ByVal sender As Object, ByVal e As PortalActionButtonClickEventArgs)
        PortalItemHelper.CopyToClipboard(PaneContext, PortalItemHelper.CopyMode.Copy)
    End Sub

    Public Sub OnCopyAllClick(ByVal sender As Object, ByVal e As PortalActionButtonClickEventArgs)
        ' The button is in the settings dialog, whose pane shows a copy of the item without its
        ' children: the children copied are those of the item the dialog edits.
        PortalItemHelper.CopyAllToClipboard(New PortalData.DataContext(PaneContext, PaneContext.Site.AdminItem), PortalItemHelper.CopyMode.Copy)
    End Sub

    Public Sub OnPasteClick(ByVal sender As Object, ByVal e As PortalActionButtonClickEventArgs)
        PortalItemHelper.PasteFromClipboard(PaneContext, Nothing)
    End Sub

    ''' <summary>
    ''' Forces "MenuShow" to True on the sub item before building its fields, then adds common menu
    ''' item fields, menu action fields (with no item) and a Copy button whose handler copies
    ''' through PaneContext.
    ''' </summary>
    Public Overridable ReadOnly Property GetSubItemAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext) As System.Collections.ArrayList Implements IPortalAdminableContainer.GetSubItemAdminFieldList
        Get
            Dim fields As New ArrayList

            item.ItemSettings.SetSetting("MenuShow", True)
            PortalMenu.AddMenuItemCommonFieldList(fields, item, context)
            PortalMenu.MenuAction.GetAdminFieldList(fields, context, Nothing)

            fields.Add(New PortalFieldButton(item, "Copy", EditClipboardCopy, "Styles/Standard/Layout/Icons/Copy.gif", AddressOf OnCopyClick, False, Nothing))
            Return fields
        End Get
    End Property

    ''' <summary>
    ''' Reports every sub item edit as a change.
    ''' </summary>
    Protected Function SubItemAdminChanged(ByVal item As IPortalItem) As Boolean Implements IPortalAdminableContainer.SubItemAdminChanged
        Return True
    End Function

    ''' <summary>
    ''' Reports the pane's own admin edits as no change.
    ''' </summary>
    Public Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
        Return False
    End Function

    ''' <summary>
    ''' Copies into a new list so sorting never reorders the caller's collection; order comes from
    ''' PortalSelectableItem.Sorter.
    ''' </summary>
    Protected Function SortedItems(ByVal items As ICollection) As IList
        Dim colItems As New ArrayList(items)
        colItems.Sort(New PortalSelectableItem.Sorter)
        Return colItems
    End Function

    ''' <summary>
    ''' Stays Nothing unless OnLoad finds a selector name; WithEvents lets OnSelectorChanged handle
    ''' its SelectorChanged event.
    ''' </summary>
    Dim WithEvents m_menuSelector As PortalSelector = Nothing

    ''' <summary>
    ''' Early exits jump to SkipRenderMenu, so nothing is added when the item or menu is missing.
    ''' </summary>
    Private Sub RenderMenu()
        Dim rootMenuItem As PortalMenu.MenuItem
        Dim rootPath As String
        Dim maxLevel As Integer
        Dim src As IPortalItem
        Dim script As StringBuilder

        If PaneContext.Item Is Nothing Then GoTo SkipRenderMenu
        If m_menu Is Nothing Then GoTo SkipRenderMenu

        ' Create a root menu item, then iterate through the database and flesh out whatever we need in the tree.
        rootMenuItem = New PortalMenu.MenuItem

        ' Normalises the root path to one leading slash and no trailing one, for example
        ' "products/tools/" becomes "/products/tools" and "/" becomes "/". An empty value stays
        ' empty.
        rootPath = PaneContext.Item.Value("MenuRootPath", "")
        If rootPath <> "" Then
            rootPath = "/" & rootPath.Trim("/"c)
        End If
        ' Children of the pane's item are attached under the node FindMenuItem returns for
        ' rootPath within the fresh root, and CollectMenuItems then works over that same tree.
        m_menu.AddMenuItemChildren(PaneContext, rootMenuItem, m_menu.FindMenuItem(rootMenuItem, rootMenuItem, rootPath), PaneContext.Item, "", True)
        m_menu.CollectMenuItems(PaneContext.Item, PaneContext, rootMenuItem)

        If rootMenuItem Is Nothing Then GoTo SkipRenderMenu

        ' Defaults to 0 when the setting is absent.
        maxLevel = PaneContext.Item.ItemSettings.GetIntSetting("MenuShowMaxLevel", 0)

        ' Find the selected item. If will automatically evaluate its path.
        src = Nothing
        ' Without a selector, src stays Nothing and is still passed on to path selection.
        If m_menuSelector IsNot Nothing Then
            src = PaneContext.Site.SiteItems(m_menuSelector.Value(Nothing))
        End If
        m_menu.SelectMenuItemsOnPath(rootMenuItem, src, PaneContext, maxLevel)

        ' Render the menu
        If rootMenuItem IsNot Nothing Then

            ' Render the menu       
            script = New StringBuilder

            ' No markup is emitted when the root has no sub items. Otherwise the menu name is
            ' "menu" plus the item ID, for example item 42 gives "menu42", and handles are
            ' included only in SHOW_DETAIL mode.
            If rootMenuItem.SubItems IsNot Nothing AndAlso rootMenuItem.SubItems.Count > 0 Then

                ' Render out all sub items
                RenderItems(rootMenuItem.SubItems, script, "menu" & PaneContext.Item.ItemID.ToString, True, ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL)
                Controls.Add(New LiteralControl(script.ToString))
            End If
        End If

SkipRenderMenu:
    End Sub

    ''' <summary>
    ''' Any change of the selector re-renders this pane through PortalPane.Update.
    ''' </summary>
    Protected Sub OnSelectorChanged(ByVal sender As Object, ByVal scArgs As IPortalSelectable.SelectorChangedEventArgs) Handles m_menuSelector.SelectorChanged
        PortalPane.Update(Me)
    End Sub

    ''' <summary>
    ''' Subclasses append the markup for items to script; top marks the outermost call, and
    ''' includeHandles is passed through to item extras.
    ''' </summary>
    Protected MustOverride Sub RenderItems(ByVal items As ICollection, ByVal script As StringBuilder, ByVal menuname As String, Optional ByVal top As Boolean = False, Optional ByVal includeHandles As Boolean = True)

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        Dim selectorName As String
        ' An empty value means the menu follows no selector.
        selectorName = PaneContext.Item.Value("MenuSelector")
        If selectorName <> "" Then
            m_menuSelector = PaneContext.SessionContext.Selectors(selectorName)
        End If

        Dim childItem As IPortalItem
        Dim context As PortalData.DataContext

        ' Each active, accessible child gets its own DataContext, and an action site is registered
        ' under that context only when a menu action exists for it.
        For Each childItem In PaneContext.Item.Children(PortalItemState.Active)
            If childItem.IsAccessable Then
                context = New PortalData.DataContext(PaneContext, childItem, Nothing, Nothing)

                If PortalMenu.MenuAction.ActionExists(context) Then
                    PaneContext.Site.ActionSites.Add(context, New PortalActionSite(context, PortalMenu.MenuAction))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rendering waits for PreRender, so postback events raised after Load (selector change, add,
    ''' paste) are reflected in the tree.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        MyBase.OnPreRender(e)

        RenderMenu()
    End Sub

    ' On Submit (user requests addition of new choice)
    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As PortalActionButtonClickEventArgs)
        ' Create the item for editing
        Dim item As IPortalItem = PortalItemHelper.CreateSubItem(PaneContext.Item, "MenuItem")
        ' The new "MenuItem" child inherits from "Standard.PortalMenuItem" and is saved before the
        ' admin page switches to the MenuItem group to edit it.
        item.InheritsFromName = "Standard.PortalMenuItem"
        item.Save()

        ' Go to the item edit page
        PaneContext.Site.ChangeAdminPage(FieldGroups.MenuItem.GroupName, item)
    End Sub

    ''' <summary>
    ''' Holds the enum's default value until the host sets it through ISubLayoutPane.
    ''' </summary>
    Private m_showmode As ISubLayoutPane.ShowModeTypes

    Public Property ShowMode() As ISubLayoutPane.ShowModeTypes Implements ISubLayoutPane.ShowMode
        Get
            Return m_showmode
        End Get
        Set(ByVal value As ISubLayoutPane.ShowModeTypes)
            m_showmode = value
        End Set
    End Property
End Class
