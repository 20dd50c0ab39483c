' Builds a navigation tree of MenuItem nodes from the portal's item hierarchy, then renders the
' chain of nodes leading to a chosen item as a locator pane. PortalMenu supplies the admin field
' descriptors and field lists, builds the tree (AddMenuItem and AddMenuItemChildren recurse over
' portal items, and FindMenuItem places nodes by path), and runs a pass that prunes nodes by their
' show-when setting. CollectMenuItems fills a root node from a pane's settings and may move the
' root lower. GetPathMenuItemsTo calls it, adds the target item, and extracts the root-to-target
' chain. PortalMenuLocatorPane resolves its CurrentItem setting at render time and hands that
' chain to the themed renderer.
Option Explicit On 

Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class PortalMenu

#Region "Menu Action"

    ''' <summary>
    ''' Shared action named "Menu". GetMenuItemUrl uses it to choose between an action URL and a
    ''' plain item URL, and the locator pane uses it to register action sites for its children.
    ''' </summary>
    Public Shared MenuAction As New PortalAction("Menu", FieldGroups.ActionClick)

#End Region

#Region "Admin Field Definitions"

    ''' <summary>
    ''' Shared descriptors referenced by the field-list builders below. The MenuItem* groups
    ''' describe settings stored on each portal item, and the Menu* groups describe settings stored
    ''' on the menu pane.
    ''' </summary>
    Public Shared MenuItemAppearanceMenuShow As New FieldDescriptor(FieldGroups.MenuItemAppearance, "Show Menu Item", 0)
    Public Shared MenuItemAppearanceMenuTitle As New FieldDescriptor(FieldGroups.MenuItemAppearance, "Title", 50)
    Public Shared MenuItemAppearanceMenuDescription As New FieldDescriptor(FieldGroups.MenuItemAppearance, "Description", 51)
    Public Shared MenuItemAppearanceHint As New FieldDescriptor(FieldGroups.MenuItemAppearance, "Rollover Text (Hint)", 52)
    Public Shared MenuItemAppearanceMenuShowWhen As New FieldDescriptor(FieldGroups.MenuItemAppearance, "Conditionally Show", 60)
    Public Shared MenuItemAppearanceMenuSeparator As New FieldDescriptor(FieldGroups.MenuItemAppearance, "Separator", 80)
    Public Shared MenuItemArrangementMenuPath As New FieldDescriptor(FieldGroups.MenuItemArrangement, "Parent Path", 10)
    Public Shared MenuItemArrangementOrder As New FieldDescriptor(FieldGroups.MenuItemArrangement, "Sequence #", 20)
    Public Shared MenuItemArrangementHomePage As New FieldDescriptor(FieldGroups.MenuItemArrangement, "Home Page", 30)

    Public Shared MenuAppearanceOrientation As New FieldDescriptor(FieldGroups.MenuAppearance, "Orientation", 10)
    Public Shared MenuAppearanceShowHome As New FieldDescriptor(FieldGroups.MenuAppearance, "Include Home", 20)
    Public Shared MenuArrangementSearchFromItem As New FieldDescriptor(FieldGroups.MenuArrangement, "Search from Item", 10)
    Public Shared MenuArrangementRootPath As New FieldDescriptor(FieldGroups.MenuArrangement, "Root Path", 20)
    Public Shared MenuArrangementSelector As New FieldDescriptor(FieldGroups.MenuArrangement, "Selector", 30)
    Public Shared MenuArrangementMenuShowMaxLevels As New FieldDescriptor(FieldGroups.MenuArrangement, "Maximum Levels", 40)

#End Region

    ''' <summary>
    ''' Title, path and order fields are always added. Description, hint, show-when and separator
    ''' fields are added only when the item's stored MenuShow setting is already true, so they
    ''' appear once the item has been saved as shown.
    ''' </summary>
    Public Shared Sub AddMenuItemCommonFieldList(ByVal fieldlist As IList, ByVal item As IPortalItem, ByVal context As PortalData.DataContext)
      fieldlist.Add(New PortalField(item, "MenuTitle", MenuItemAppearanceMenuTitle, 40))
      fieldlist.Add(New PortalField(item, "MenuPath", MenuItemArrangementMenuPath, 40))
      fieldlist.Add(New PortalField(item, "Pane/Order", MenuItemArrangementOrder, 5))

      If (item.ItemSettings.GetBooleanSetting("MenuShow", False)) Then
        fieldlist.Add(New PortalField(item, "MenuDesc", MenuItemAppearanceMenuDescription, 40))
        fieldlist.Add(New PortalField(item, "Hint", MenuItemAppearanceHint, 40))
        Dim fldShowWhen As New PortalFieldChoice(item, "MenuShowWhen", MenuItemAppearanceMenuShowWhen)
        ' The empty value means "inherit": SelectMenuItemsOnPathRecursive keeps the parent's
        ' showWhen when MenuShowWhen is empty, and the other values must match its Case labels
        ' exactly.
        fldShowWhen.AddItem("(Same as Parent)", "")
        fldShowWhen.AddItem("Never", "never")
        fldShowWhen.AddItem("Always", "always")
        fldShowWhen.AddItem("Active", "active")
        fldShowWhen.AddItem("Parent Active", "parentactive")
        fldShowWhen.AddItem("Sibling Active", "siblingactive")
        fldShowWhen.AddItem("Parent Selected", "parentselected")
        fldShowWhen.AddItem("Sibling Selected", "siblingselected")
        fieldlist.Add(fldShowWhen)
        fieldlist.Add(New PortalFieldFlags(item, "MenuSeparator", MenuItemAppearanceMenuSeparator, GetType(PortalSelectableItem.SeparatorFlags)))
      End If

    End Sub

    ''' <summary>
    ''' Adds the home-page and show flags ahead of the common fields. FindStartItem reads
    ''' MenuHomePage, and MenuShow decides both which common fields appear and whether AddMenuItem
    ''' links the item.
    ''' </summary>
    Public Shared Sub AddMenuItemFieldList(ByVal fieldlist As IList, ByVal item As IPortalItem, ByVal context As PortalData.DataContext)
      fieldlist.Add(New PortalFieldBoolean(item, "MenuHomePage", MenuItemArrangementHomePage, False, False, Nothing))
      fieldlist.Add(New PortalFieldBoolean(item, "MenuShow", MenuItemAppearanceMenuShow, False, True, Nothing))
      AddMenuItemCommonFieldList(fieldlist, item, context)
    End Sub

    Public Sub GetAdminFieldList(ByVal fieldlist As IList, ByVal context As PortalData.DataContext, ByVal paneItem As IPortalItem)
      ' The "(Entire Site)" choice stores a scripted expression. CollectMenuItems evaluates the
      ' stored value with EvalToString and looks up the result by name in the repository.
      PortalData.DataCollection.CreateScriptableChoice(fieldlist, paneItem, "MenuRootItemName", MenuArrangementSearchFromItem, context, False, New NameValue() {New NameValue("(Entire Site)", "{=Site.SiteInfo.Name}")})
      fieldlist.Add(New PortalField(paneItem, "MenuRootPath", MenuArrangementRootPath))
      fieldlist.Add(New PortalFieldSelectorChoice(paneItem, "MenuSelector", MenuArrangementSelector, context))
      fieldlist.Add(New PortalFieldInteger(paneItem, "MenuShowMaxLevel", MenuArrangementMenuShowMaxLevels, 8))
      Dim fldOrientation As New PortalFieldChoice(paneItem, "MenuOrientation", MenuAppearanceOrientation)
      fldOrientation.AddItem(0, "Vertical", "vertical")
      fldOrientation.AddItem(1, "Horizontal", "horizontal")
      fieldlist.Add(fldOrientation)
    End Sub

    ''' <summary>
    ''' Tree node used throughout this file. Its Title, Item, Url, SubItems, Visible and Active
    ''' state all come from PortalSelectableItem, and only the prefix is specialised here.
    ''' </summary>
    Public Class MenuItem
      Inherits PortalSelectableItem

      Protected Overrides ReadOnly Property ItemPrefix() As String
        Get
          Return "Menu"
        End Get
      End Property

    End Class

    ''' <summary>
    ''' Typed list of MenuItem. GetPathMenuItemsToRecursive appends the target and then inserts
    ''' ancestors at index 0, and the locator pane passes the result to RenderItems as an
    ''' ICollection.
    ''' </summary>
    Public Class MenuItemCollection
      Inherits CollectionBase

      Public Sub Add(ByVal value As MenuItem)
        MyBase.List.Add(value)
      End Sub

      Default Public ReadOnly Property Item(ByVal index As Integer) As MenuItem
        Get
          Return CType(MyBase.List(index), MenuItem)
        End Get
      End Property

      Public Sub Insert(ByVal index As Integer, ByVal value As MenuItem)
        MyBase.List.Insert(index, value)
      End Sub

    End Class

    ''' <summary>
    ''' Resolves a slash-separated path of titles. A leading slash starts at rootMenuItem, and
    ''' anything else starts at relMenuItem. At each step the first child whose Title equals the
    ''' segment is followed, and a missing segment is created as a title-only node, so the tree
    ''' grows and a node is always returned. Example: "/Products/Tools/" splits to ["", "Products",
    ''' "Tools", ""], the loop runs over elements 1 to 2, and it returns root→Products→Tools. "/"
    ''' splits to ["", ""], the loop never runs, and it returns root.
    ''' </summary>
    Public Function FindMenuItem(ByVal rootMenuItem As MenuItem, ByVal relMenuItem As MenuItem, ByVal menuPath As String) As MenuItem

      Dim menupathnames() As String = menuPath.Split("/"c)
      ' Split never returns an empty array, so an empty path is caught by the string test and
      ' yields relMenuItem unchanged.
      If (menuPath <> "") And (menupathnames.Length > 0) Then
        Dim lastpathname As Integer = menupathnames.Length - 1
        Dim element As Integer
        Dim navMenuItem As MenuItem
        Dim searchMenuItem As MenuItem
        If menupathnames(0) = "" Then
          element = 1
          navMenuItem = rootMenuItem
        Else
          element = 0
          navMenuItem = relMenuItem
        End If
        If menupathnames(lastpathname) = "" Then
          lastpathname -= 1
        End If

        For element = element To lastpathname
          searchMenuItem = Nothing

          ' A node without children gets a new list and no search, so the current segment is
          ' always created just below.
          If navMenuItem.SubItems Is Nothing Then
            navMenuItem.SubItems = New ArrayList
          Else
            Dim mi As MenuItem
            For Each mi In navMenuItem.SubItems
              If mi.Title = menupathnames(element) Then
                searchMenuItem = mi
                Exit For
              End If
            Next
          End If

          If searchMenuItem Is Nothing Then
            searchMenuItem = New MenuItem
            searchMenuItem.Title = menupathnames(element)
            navMenuItem.SubItems.Add(searchMenuItem)
          End If
          navMenuItem = searchMenuItem
        Next

        Return navMenuItem
      Else
        Return relMenuItem
      End If

    End Function

    ''' <summary>
    ''' Depth-first, pre-order search by reference to the portal item. It returns the first node
    ''' whose Item is pitem, or Nothing when no node in the subtree refers to it.
    ''' </summary>
    Public Function FindMenuItem(ByVal rootMenuItem As MenuItem, ByVal pitem As IPortalItem) As MenuItem
      If rootMenuItem.Item Is pitem Then
        Return rootMenuItem
      End If

      If Not rootMenuItem.SubItems Is Nothing Then
        Dim ssm As MenuItem
        For Each mi As MenuItem In rootMenuItem.SubItems
          ssm = FindMenuItem(mi, pitem)
          If Not ssm Is Nothing Then
            Return ssm
          End If
        Next
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Sorts the active children in place when they come back as an ArrayList. The first accessible
    ''' child flagged MenuHomePage wins at once. Otherwise the result is the first accessible child
    ''' of subtype "Page" in sorted order, or Nothing if there is none.
    ''' </summary>
    Public Shared Function FindStartItem(ByVal siteItem As IPortalItem) As IPortalItem
      Dim spitem As IPortalItem = Nothing
      Dim citem As IPortalItem
      Dim ch As IList = siteItem.Children(PortalItemState.Active)
      If TypeOf (ch) Is ArrayList Then
        CType(ch, ArrayList).Sort()
      End If

      For Each citem In ch
        If citem.ItemSettings.GetBooleanSetting("MenuHomePage", False) AndAlso citem.IsAccessable Then
          spitem = citem
          Exit For
        ElseIf spitem Is Nothing AndAlso PortalItemHelper.GetSubType(citem) = "Page" AndAlso citem.IsAccessable Then
          spitem = citem
        End If
      Next
      Return spitem
    End Function

    ''' <summary>
    ''' Builds a context for the item so that both the action check and the URL builders see that
    ''' item rather than the pane's item.
    ''' </summary>
    Protected Function GetMenuItemUrl(ByVal pitem As IPortalItem, ByVal context As PortalData.DataContext) As String
      Dim actitemcontext As New PortalData.DataContext(context, pitem, Nothing, Nothing)
      If PortalMenu.MenuAction.ActionExists(actitemcontext) Then
        Return context.Site.BuildUrlToItemAction(actitemcontext, PortalMenu.MenuAction)
      Else
        Return context.Site.BuildUrlToItem(actitemcontext)
      End If
    End Function

    ''' <summary>
    ''' Children are processed first, into newMenuItem, so the node knows whether it has sub-items
    ''' before deciding what it is. A shown item, or any item when checkShow is False, gets its Item
    ''' and Url. An unshown item that gained children becomes a title-only grouping node titled by
    ''' MenuTitle or else the item Title. A node with neither is discarded. Children receive
    ''' newMenuItem as their relative base, so a child's relative MenuPath nests under its parent
    ''' while "/..." paths still start at rootMenuItem.
    ''' </summary>
    Public Sub AddMenuItem(ByVal context As PortalData.DataContext, ByVal rootMenuItem As MenuItem, ByVal menuItem As MenuItem, ByVal pitem As IPortalItem, Optional ByVal rootpath As String = "", Optional ByVal includeHome As Boolean = True, Optional ByVal includeChildren As Boolean = True, Optional ByVal checkShow As Boolean = True)
      Dim newMenuItem As New MenuItem
      If includeChildren AndAlso Not pitem.ItemSettings.GetBooleanSetting("MenuNoSearch", False) Then
        AddMenuItemChildren(context, rootMenuItem, newMenuItem, pitem, rootpath, includeHome)
      End If
      If (Not checkShow) OrElse pitem.ItemSettings.GetBooleanSetting("MenuShow", False) Then
        newMenuItem.Item = pitem

        newMenuItem.Url = GetMenuItemUrl(pitem, context)
      ElseIf Not newMenuItem.SubItems Is Nothing Then
        newMenuItem.Title = pitem.Value("MenuTitle")
        If newMenuItem.Title = "" Then
          newMenuItem.Title = pitem.Title
        End If
      End If


      If Not newMenuItem.SubItems Is Nothing Or Not newMenuItem.Item Is Nothing Then
        ' The item's own MenuPath picks the parent node, and an empty path places it directly
        ' under menuItem.
        Dim currMenuItem As MenuItem = FindMenuItem(rootMenuItem, menuItem, pitem.Value("MenuPath"))
        If currMenuItem.SubItems Is Nothing Then
          currMenuItem.SubItems = New ArrayList
          currMenuItem.SubItems.Add(newMenuItem)
        Else
          Dim existingMenuItem As MenuItem = Nothing

          Dim ml As MenuItem
          For Each ml In currMenuItem.SubItems
            ' Same-titled siblings merge only when at least one lacks an Item. Two real items with
            ' the same title stay separate, but a placeholder created by a path absorbs the item.
            ' Example: a child with MenuPath "Tools" creates an empty "Tools" node, and a later
            ' shown item titled "Tools" fills in its Item and Url instead of duplicating it.
            If ml.Title = newMenuItem.Title And (ml.Item Is Nothing Or newMenuItem.Item Is Nothing) Then
              existingMenuItem = ml
              Exit For
            End If
          Next

          If Not existingMenuItem Is Nothing Then
            If Not newMenuItem.Item Is Nothing Then
              existingMenuItem.Item = newMenuItem.Item
              existingMenuItem.Url = newMenuItem.Url
            End If
            If Not newMenuItem.SubItems Is Nothing Then
              If existingMenuItem.SubItems Is Nothing Then
                existingMenuItem.SubItems = New ArrayList
              End If
              ' Children of the new node are appended after the existing node's children, so
              ' merged groups keep the order in which items were added.
              existingMenuItem.SubItems.AddRange(newMenuItem.SubItems)
            End If
          Else
            currMenuItem.SubItems.Add(newMenuItem)
          End If
        End If

      End If

    End Sub

    ''' <summary>
    ''' Adds each active, accessible child through AddMenuItem with children included and MenuShow
    ''' checked, all against the same root and base node.
    ''' </summary>
    Public Function AddMenuItemChildren(ByVal context As PortalData.DataContext, ByVal rootMenuItem As MenuItem, ByVal menuItem As MenuItem, ByVal rootpitem As IPortalItem, Optional ByVal rootpath As String = "", Optional ByVal includeHome As Boolean = True) As Boolean
      For Each pitem As IPortalItem In rootpitem.Children(PortalItemState.Active)
        If pitem.IsAccessable Then
          AddMenuItem(context, rootMenuItem, menuItem, pitem, rootpath, includeHome)
        End If
      Next
    End Function

    ''' <summary>
    ''' Parameters are Object, so member access here is late-bound. The result is True when the node
    ''' or any descendant refers to selecteditem, and it is always False for a Nothing selection.
    ''' </summary>
    Public Function IsMenuItemOnPath(ByVal menuitem As Object, ByVal selecteditem As Object) As Boolean
      If selecteditem Is Nothing Then
        Return False
      End If

      If menuitem.Item Is selecteditem Then
        Return True
      End If

      If menuitem.IsSubMenu Then
        For Each smi As MenuItem In menuitem.SubItems
          If IsMenuItemOnPath(smi, selecteditem) Then
            Return True
          End If
        Next
      End If

      Return False
    End Function

    ''' <summary>
    ''' Post-order pass. Children are evaluated first with flags about this node, hidden children
    ''' are removed, and then this node's own visibility is set. parentOnPath means the parent's
    ''' subtree contains the selection, parentSelected means the parent is the selection, and
    ''' siblingSelected means some node at this level is the selection. A node's own MenuShowWhen
    ''' replaces the inherited showWhen for itself and everything below it.
    ''' </summary>
    Public Function SelectMenuItemsOnPathRecursive(ByVal menuItem As MenuItem, ByVal selectedItem As IPortalItem, ByVal parentOnPath As Boolean, ByVal parentSelected As Boolean, ByVal siblingSelected As Boolean, ByVal showWhen As String, ByVal context As PortalData.DataContext, ByVal level As Integer, ByVal maxLevel As Integer) As Boolean

      Dim SelfIsSelected As Boolean = menuItem.Item Is selectedItem
      Dim SelfIsOnPath As Boolean = IsMenuItemOnPath(menuItem, selectedItem)

      If Not menuItem.Item Is Nothing Then
        Dim mi As String = menuItem.Item.Value("MenuShowWhen")
        If mi <> "" Then
          showWhen = mi
        End If
      End If

      ' ChildSelected is computed before recursing, so every child learns whether any node at its
      ' level is the selection.
      If menuItem.IsSubMenu Then
        Dim ChildSelected As Boolean = False
        Dim smi As MenuItem
        For Each smi In menuItem.SubItems
          If smi.Item Is selectedItem Then
            ChildSelected = True
          End If

        Next
        For Each smi In menuItem.SubItems
          SelectMenuItemsOnPathRecursive(smi, selectedItem, SelfIsOnPath, SelfIsSelected, ChildSelected, showWhen, context, level + 1, maxLevel)
        Next

        Dim i As Integer
        ' Walks backwards so that RemoveAt does not shift indices that have not been checked yet.
        For i = menuItem.SubItems.Count - 1 To 0 Step -1
          If Not CType(menuItem.SubItems(i), MenuItem).Visible Then
            menuItem.SubItems.RemoveAt(i)
          End If
        Next
        ' Resetting to Nothing makes a node whose children were all hidden count as a leaf below,
        ' so an empty grouping node without an Item gets hidden.
        If menuItem.SubItems.Count = 0 Then
          menuItem.SubItems = Nothing
        End If
      End If

      menuItem.Active = SelfIsSelected

      ' The root starts at level 0, and a maxLevel of zero or less means no limit. With maxLevel
      ' 2, level-3 nodes are hidden and then removed by their parent's pruning loop.
      If maxLevel > 0 AndAlso level > maxLevel Then
        menuItem.Visible = False
        Return SelfIsOnPath
      End If

      If (Not menuItem.IsSubMenu) AndAlso menuItem.Item Is Nothing Then
        menuItem.Visible = False
      ElseIf Not menuItem.Item Is Nothing AndAlso Not menuItem.Item.IsVisible(context, Nothing, Nothing) Then
        ' Items not visible in context stay listed with a suffix when the context item is
        ' adminable. They skip the showWhen rules and keep their current Visible value.
        If context.Item.IsAdminable Then
          menuItem.Title &= " (not visible)"
        Else
          menuItem.Visible = False
        End If
      Else
        ' A showWhen with no matching case leaves Visible as it was. Example for "siblingactive":
        ' when the selection is inside A's subtree but is not A itself, A's children get
        ' parentOnPath True and parentSelected False, so they show.
        Select Case showWhen
          Case "always"
            menuItem.Visible = True
          Case "never"
            menuItem.Visible = False
          Case "active"
            menuItem.Visible = SelfIsOnPath
          Case "parentactive"
            menuItem.Visible = (parentOnPath Or parentSelected)
          Case "siblingactive"
            menuItem.Visible = (parentOnPath And Not parentSelected)
          Case "parentselected"
            menuItem.Visible = parentSelected
          Case "siblingselected"
            menuItem.Visible = siblingSelected
        End Select

      End If
      Return SelfIsOnPath
    End Function
    ''' <summary>
    ''' Seeds the root at level 0 as on-path and "always" shown. The flag computed here records
    ''' whether one of the root's children is the selection and is passed as the root's
    ''' siblingSelected.
    ''' </summary>
    Public Sub SelectMenuItemsOnPath(ByVal rootMenuItem As MenuItem, ByVal selectedItem As IPortalItem, ByVal context As PortalData.DataContext, ByVal maxlevel As Integer)
      Dim ParentSelected As Boolean = False

      If Not rootMenuItem.SubItems Is Nothing Then
        Dim mi As MenuItem
        For Each mi In rootMenuItem.SubItems
          If mi.Item Is selectedItem Then
            ParentSelected = True
          End If
        Next
      End If

      SelectMenuItemsOnPathRecursive(rootMenuItem, selectedItem, True, False, ParentSelected, "always", context, 0, maxlevel)
    End Sub

    ''' <summary>
    ''' Fills rootMenuItem from the item named by the evaluated MenuRootItemName, then narrows the
    ''' root. With MenuRootPath set, the ByRef root is replaced by the node at that path, created if
    ''' missing. Otherwise the pane's ancestors are walked up to the nearest one with MenuShow, and
    ''' if that item is in the tree it becomes the root. The walk stops at that first ancestor
    ''' whether or not it is found.
    ''' </summary>
    Public Sub CollectMenuItems(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, ByRef rootMenuItem As MenuItem)

      Dim menuRootPath As String = paneItem.Value("MenuRootPath")
      Dim menuUseRootPath As Boolean = True
      Dim menuRootItemName As String = paneItem.Value("MenuRootItemName")
      If menuRootItemName <> "" Then
        Dim rootpitem As IPortalItem = paneItem.Repository(PortalScript.PortalScriptedValue.EvalToString(menuRootItemName, context, Nothing, Nothing, Nothing))
        If Not rootpitem Is Nothing Then
          AddMenuItemChildren(context, rootMenuItem, rootMenuItem, rootpitem, menuRootPath, menuUseRootPath)
        End If
      End If

      If menuRootPath <> "" Then
        rootMenuItem = FindMenuItem(rootMenuItem, rootMenuItem, menuRootPath)
      Else
        Dim checkpitem As IPortalItem = paneItem.ItemParent
        Do While Not checkpitem Is Nothing
          If checkpitem.ItemSettings.GetBooleanSetting("MenuShow", False) Then
            Dim newNodeMenuItem As MenuItem = FindMenuItem(rootMenuItem, checkpitem)
            If newNodeMenuItem Is Nothing Then
              Exit Do
            Else
              rootMenuItem = newNodeMenuItem
              Exit Do
            End If
          End If
          checkpitem = checkpitem.ItemParent
        Loop
      End If

    End Sub

    ''' <summary>
    ''' Depth-first search that builds the path while unwinding. Example: root→A→B with B as the
    ''' target adds B, then inserts A at index 0, then root at index 0, giving [root, A, B].
    ''' </summary>
    Protected Function GetPathMenuItemsToRecursive(ByVal menuItems As MenuItemCollection, ByVal menuItemNode As MenuItem, ByVal toItem As IPortalItem) As Boolean

      If menuItemNode.Item Is toItem Then
        menuItems.Add(menuItemNode)
        Return True
      End If

      If Not menuItemNode.SubItems Is Nothing Then

        Dim childMenuItem As MenuItem
        For Each childMenuItem In menuItemNode.SubItems
          If GetPathMenuItemsToRecursive(menuItems, childMenuItem, toItem) Then
            menuItems.Insert(0, menuItemNode)
            Return True
          End If
        Next

      End If

      Return False
    End Function

    Function GetPathMenuItemsTo(ByVal paneItem As IPortalItem, ByVal toItem As IPortalItem, ByVal context As PortalData.DataContext) As MenuItemCollection
      Dim menuItems As New MenuItemCollection

      Dim rootMenuItem As MenuItem = New MenuItem
      CollectMenuItems(paneItem, context, rootMenuItem)
      ' Adds the target itself without children and without the MenuShow check, so a node with its
      ' Item exists even if the target is hidden, placed by its MenuPath under the collected root.
      AddMenuItem(context, rootMenuItem, rootMenuItem, toItem, "", False, False, False)

      ' When the target is found, the first entry (the root) is dropped, so [root, A, B] becomes
      ' [A, B]. When it is not found, the collection stays empty, and Nothing is never returned.
      If Not GetPathMenuItemsToRecursive(menuItems, rootMenuItem, toItem) Then
      ElseIf menuItems.Count > 0 Then
        menuItems.RemoveAt(0)
      End If

      Return menuItems
    End Function
  End Class

  ''' <summary>
  ''' The attribute marks this as an Ajax-updatable pane. OnSelectorChanged calls PortalPane.Update
  ''' on it when the evaluated CurrentItem selector changes.
  ''' </summary>
  <PortalPane.PortalAjaxUpdatePane()> Public Class PortalMenuLocatorPane
    Inherits UserControl
    Implements IPortalItemControl
    Implements IPortalAdminableControl

    ''' <summary>
    ''' Private PortalMenu instance, needed because the path and field-list methods are instance
    ''' members.
    ''' </summary>
    Private m_menu As New PortalMenu
    Private m_context As PortalData.DataContext

    Public Shared MenuNavigationCurrentItem As New FieldDescriptor(FieldGroups.MenuNavigation, "Current Item", 100)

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

    ''' <summary>
    ''' Must be set before OnLoad and Render run, since both dereference PaneContext without a
    ''' check.
    ''' </summary>
    Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
      Get
        Return m_context
      End Get
      Set(ByVal Value As PortalData.DataContext)
        m_context = Value
      End Set
    End Property

    ''' <summary>
    ''' Fields are listed in order: the current-item choice, then the "Menu" tab style fields, then
    ''' the menu arrangement and orientation fields from PortalMenu.
    ''' </summary>
    Public Overridable ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As System.Collections.ArrayList Implements IPortalAdminableControl.GetAdminFieldList
      Get
        Dim fieldlist As New ArrayList

        PortalData.DataCollection.CreateScriptableChoice(fieldlist, context.Item, "CurrentItem", MenuNavigationCurrentItem, context)
        PortalTabPane.AddTabStyleFieldList(fieldlist, context.Item, context, "Menu", FieldGroups.AppearanceStyleMenu)
        m_menu.GetAdminFieldList(fieldlist, context, context.Item)

        Return fieldlist
      End Get
    End Property

    Public Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
      Return False
    End Function

    ''' <summary>
    ''' Starts from the raw MenuStyle setting and replaces it with the themed style's CSS class
    ''' whenever a themed style resolves. The "Orientation" setting selects the tab style component
    ''' and is also passed to the shared renderer.
    ''' </summary>
    Protected Overridable Sub RenderItems(ByVal items As ICollection, ByVal writer As HtmlTextWriter, ByVal menuname As String, ByVal context As PortalData.DataContext)
      Dim StyleString As String = PaneContext.Item.Value("MenuStyle")
      Dim TabsOrientationVertical As String = PaneContext.Item.Value("Orientation")
      Dim TabStyleComponent As PortalStyleThemeComponent = PortalTabPane.TabStyleComponent(TabsOrientationVertical)
      Dim style As PortalStyles.PortalStyleReference = PaneContext.Site.Styles.ThemedStyle(PaneContext.Item, TabStyleComponent, PaneContext.Item, context, "MenuStyle", True)
      If Not style Is Nothing AndAlso Not style.Style Is Nothing Then
        StyleString = style.CSSClass
      End If
      PortalSelectableItem.RenderItems(items, StyleString, writer, menuname, TabsOrientationVertical)
    End Sub

    Protected Overloads Overrides Sub OnLoad(ByVal e As System.EventArgs)
      MyBase.OnLoad(e)
      ' Passing OnSelectorChanged during evaluation ties the pane's refresh to the CurrentItem
      ' selector.
      Dim menusc As String = PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("CurrentItem"), PaneContext, AddressOf OnSelectorChanged, Nothing, Nothing)
      Dim citem As IPortalItem
      ' Registers an action site for each active, accessible child that has the Menu action, using
      ' a context built for that child.
      For Each citem In PaneContext.Item.Children(PortalItemState.Active)
        If citem.IsAccessable Then
          Dim itemcontext As New PortalData.DataContext(PaneContext, citem, Nothing, Nothing)
          If PortalMenu.MenuAction.ActionExists(itemcontext) Then
            PaneContext.Site.ActionSites.Add(itemcontext, New PortalActionSite(itemcontext, PortalMenu.MenuAction))
          End If
        End If
      Next

    End Sub

    Protected Sub OnSelectorChanged(ByVal sender As Object, ByVal scArgs As IPortalSelectable.SelectorChangedEventArgs)
      PortalPane.Update(Me)
    End Sub

    ''' <summary>
    ''' Re-evaluates CurrentItem without a callback. A numeric result is looked up by ID, with
    ''' SafeCInt falling back to -1, and any other non-empty result is looked up by name. An empty
    ''' or unresolved value renders nothing.
    ''' </summary>
    Protected Overloads Overrides Sub Render(ByVal writer As HtmlTextWriter)
      Dim menuselc As String = PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("CurrentItem"), PaneContext, Nothing, Nothing, Nothing)
      Dim menuselitem As IPortalItem

      menuselitem = Nothing
      If menuselc <> "" Then
        If IsNumeric(menuselc) Then
          menuselitem = PaneContext.Item.Repository.ItemByID(PortalHelper.SafeCInt(menuselc, -1))
        Else
          menuselitem = PaneContext.Item.Repository(menuselc)
        End If
      End If

      If Not menuselitem Is Nothing Then
        Dim menuitems As PortalMenu.MenuItemCollection = m_menu.GetPathMenuItemsTo(PaneContext.Item, menuselitem, PaneContext)
        If Not menuitems Is Nothing Then

          Dim rootname_sb As New Text.StringBuilder
          ' The menu name combines "locator" with the pane's ItemID, keeping each pane's rendered
          ' menu distinct on a page.
          RenderItems(menuitems, writer, "locator" & PaneContext.Item.ItemID.ToString, PaneContext)
        End If
      End If
    End Sub

  End Class
