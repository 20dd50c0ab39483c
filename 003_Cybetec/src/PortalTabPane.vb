Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' A tab strip over the children of its item, with the pane of the current tab below it when
''' ShowContents is set. A child's TabTitle setting names its tab, and TabHide = 1 hides it unless
''' it is the current tab. A page child is a link to that page; the site frame uses the pane as its
''' tab container, naming the current page as the current tab. Subclasses supply other tabs through
''' GetItems.
''' </summary>
<PortalPane.PortalPaneBlockType()> _
Public Class PortalTabPane
    Inherits Control
    Implements IPortalItemControl, IPortalAdminableControl, IPortalAdminableContainer, IPortalAdminableToolbarControl, _
        ISubLayoutPane, IPortalTabContainer, IPostBackEventHandler

    Public Shared TabGeneralTitle As New FieldDescriptor(FieldGroups.TabGeneral, "Tab Title", 10)

    ''' <summary>
    ''' With it off, only the tab strip is shown.
    ''' </summary>
    Public ShowContents As Boolean = True

    Private m_context As PortalData.DataContext
    Private m_showMode As ISubLayoutPane.ShowModeTypes = ISubLayoutPane.ShowModeTypes.SHOW_NORMAL
    Private m_items As New ArrayList

    Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    ''' <summary>
    ''' Handed to the pane of the current tab.
    ''' </summary>
    Public Property ShowMode() As ISubLayoutPane.ShowModeTypes Implements ISubLayoutPane.ShowMode
        Get
            Return m_showMode
        End Get
        Set(ByVal Value As ISubLayoutPane.ShowModeTypes)
            m_showMode = Value
        End Set
    End Property

    ''' <summary>
    ''' The ItemName of the current tab's item; kept in view state.
    ''' </summary>
    Public Property CurrentTab() As String Implements IPortalTabContainer.CurrentTab
        Get
            Return CStr(ViewState("CurrentTab"))
        End Get
        Set(ByVal Value As String)
            ViewState("CurrentTab") = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds the tabs and the current tab's pane again.
    ''' </summary>
    Public Sub BuildTabs() Implements IPortalTabContainer.BuildTabs
        PortalHelper.DisposeOfControls(Me)
        ChildControlsCreated = False
        EnsureChildControls()
    End Sub

    ''' <summary>
    ''' The vertical strips (orientation left or right) are styled as menus, the others as tabs.
    ''' </summary>
    Public Shared Function TabStyleComponent(ByVal orientation As String) As PortalStyleThemeComponent
        If orientation = "left" OrElse orientation = "right" Then Return PortalStyleThemeComponent.Menu
        Return PortalStyleThemeComponent.Tab
    End Function

    ''' <summary>
    ''' Adds the tab strip's orientation (setting Orientation) and its style (setting prefix &amp;
    ''' "Style") to fieldlist.
    ''' </summary>
    Public Shared Sub AddTabStyleFieldList(ByVal fieldlist As IList, ByVal item As IPortalItem, ByVal context As PortalData.DataContext, ByVal prefix As String, ByVal subgroup As FieldSubGroup)
        Dim orientation As New PortalFieldChoice(item, "Orientation", New FieldDescriptor(subgroup, "Orientation", 90), False, True)
        orientation.AddItem("Top", "", False)
        orientation.AddItem("Bottom", "bottom", False)
        orientation.AddItem("Left", "left", False)
        orientation.AddItem("Right", "right", False)
        fieldlist.Add(orientation)
        context.Site.Styles.CreateStyleChoice(fieldlist, item, TabStyleComponent(item.Value("Orientation")), prefix & "Style", subgroup, context)
    End Sub

    ''' <summary>
    ''' Adds a tab to the pane item and returns its item, or Nothing when no tab can be added.
    ''' </summary>
    Protected Overridable Function AddTab(ByVal context As PortalData.DataContext) As IPortalItem
        Dim item As IPortalItem = context.Item.CreateChildItem("NewTab")
        item.InheritsFromName = "Standard.PortalNewPane"
        PortalItemHelper.ConnectInheritance(item, Inheritance.ConnectAll)
        PortalItemHelper.SaveRecursive(item)
        Return item
    End Function

    ''' <summary>
    ''' Fills items with a PortalSelectableItem for each tab and tells whether one of them is active.
    ''' A tab that has an Action and a Context is clicked through the site's action sites.
    ''' </summary>
    Protected Overridable Function GetItems(ByVal context As PortalData.DataContext, ByVal paneItem As IPortalItem, ByVal items As IList) As Boolean
        Dim hasActive As Boolean = False
        For Each child As IPortalItem In paneItem.Children(PortalItemState.Active)
            If child.IsAccessable AndAlso (child.ItemSettings.GetIntSetting("TabHide", 0) <> 1 OrElse child.ItemName = CurrentTab) Then
                Dim tab As New PortalSelectableItem
                tab.Item = child
                tab.ID = child.ItemName
                tab.Title = child.Value("TabTitle", "")
                tab.Active = (child.ItemName = CurrentTab)
                ' Other tabs get their postback link when rendered.
                If PortalItemHelper.GetSubType(child) = "Page" Then tab.Url = context.Site.BuildUrlToItem(New PortalData.DataContext(context, child, Nothing, Nothing))
                hasActive = hasActive OrElse tab.Active
                items.Add(tab)
            End If
        Next
        Return hasActive
    End Function

    Private Function BuildItems() As Boolean
        m_items = New ArrayList
        If PaneContext Is Nothing OrElse PaneContext.Item Is Nothing Then Return False
        Return GetItems(PaneContext, PaneContext.Item, m_items)
    End Function

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        EnsureChildControls()
        ' Registered at Load, so a click on such a tab finds its action when the postback runs.
        For Each tab As PortalSelectableItem In m_items
            If Not tab.Action Is Nothing AndAlso Not tab.Context Is Nothing Then
                tab.Context.Site.ActionSites.Add(tab.Context, New PortalActionSite(tab.Context, tab.Action))
            End If
        Next
    End Sub

    ''' <summary>
    ''' With ShowContents, the current tab's pane; the first tab is current when none is.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        Dim hasActive As Boolean = BuildItems()
        If Not ShowContents OrElse m_items.Count = 0 Then Return
        If Not hasActive Then CType(m_items(0), PortalSelectableItem).Active = True
        For Each tab As PortalSelectableItem In m_items
            If tab.Active AndAlso Not tab.Item Is Nothing Then
                Controls.Add(New PortalPane(Me, New PortalData.DataContext(PaneContext, tab.Item, Nothing, Nothing), ShowMode, PortalFieldTypes.All))
            End If
        Next
    End Sub

    Public Sub SelectTab(ByVal name As String)
        CurrentTab = name
        BuildTabs()
        PortalPane.Update(Me)
    End Sub

    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        SelectTab(eventArgument)
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        MyBase.OnPreRender(e)
        ' Built again, as postback events may have changed the tabs since Load.
        Dim hasActive As Boolean = BuildItems()
        If ShowContents AndAlso Not hasActive AndAlso m_items.Count > 0 Then CType(m_items(0), PortalSelectableItem).Active = True
        For Each tab As PortalSelectableItem In m_items
            If tab.Url Is Nothing Then tab.Url = "javascript:" & Page.ClientScript.GetPostBackEventReference(Me, tab.ID)
        Next
    End Sub

    ''' <summary>
    ''' The strip goes above the contents, or below them, left or right of them as the item's
    ''' Orientation setting says.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        If PaneContext Is Nothing OrElse PaneContext.Item Is Nothing Then Return
        Dim orientation As String = PaneContext.Item.Value("Orientation")
        Dim styleName As String = PaneContext.Item.Value("TabStyle")
        Dim style As PortalStyles.PortalStyleReference = PaneContext.Site.Styles.ThemedStyle(PaneContext.Item, TabStyleComponent(orientation), PaneContext.Item, PaneContext, "TabStyle", True)
        If Not style Is Nothing AndAlso Not style.Style Is Nothing Then styleName = style.CSSClass
        Dim contentsFirst As Boolean = (orientation = "bottom" OrElse orientation = "right")
        Dim sideBySide As Boolean = (orientation = "left" OrElse orientation = "right")

        If sideBySide Then writer.Write("<table cellpadding=""0"" cellspacing=""0""><tr><td valign=""top"">")
        If contentsFirst Then RenderChildren(writer) Else PortalSelectableItem.RenderItems(m_items, styleName, writer, ClientID, orientation, PaneContext.Item.IsAdminable)
        If sideBySide Then writer.Write("</td><td valign=""top"">")
        If contentsFirst Then PortalSelectableItem.RenderItems(m_items, styleName, writer, ClientID, orientation, PaneContext.Item.IsAdminable) Else RenderChildren(writer)
        If sideBySide Then writer.Write("</td></tr></table>")
    End Sub

#Region " Administration "

    Public ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As ArrayList Implements IPortalAdminableControl.GetAdminFieldList
        Get
            Dim fields As New ArrayList
            AddTabStyleFieldList(fields, context.Item, context, "Tab", FieldGroups.AppearanceStyleTab)
            Return fields
        End Get
    End Property

    Public ReadOnly Property GetSubItemAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext) As ArrayList Implements IPortalAdminableContainer.GetSubItemAdminFieldList
        Get
            Dim fields As New ArrayList
            fields.Add(New PortalField(item, "TabTitle", TabGeneralTitle, -1, False, False))
            Return fields
        End Get
    End Property

    Public Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
        Return False
    End Function

    ''' <summary>
    ''' A tab's settings changed: the tabs are built again, and True tells its pane so.
    ''' </summary>
    Public Function SubItemAdminChanged(ByVal item As IPortalItem) As Boolean Implements IPortalAdminableContainer.SubItemAdminChanged
        BuildTabs()
        Return True
    End Function

    Public Sub EnumerateToolbarControls(ByVal toolbarControls As PortalToolbarControlCollection) Implements IPortalAdminableToolbarControl.EnumerateToolbarControls
        toolbarControls.Add(New PortalToolbarControl("pane_new", "", "Add Tab", True, AddressOf AddButton_Click, Nothing))
    End Sub

    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As PortalActionButtonClickEventArgs)
        Dim item As IPortalItem = AddTab(PaneContext)
        If Not item Is Nothing Then SelectTab(item.ItemName)
    End Sub

#End Region

End Class
