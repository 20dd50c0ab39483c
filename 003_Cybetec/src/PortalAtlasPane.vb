' Hosts a portal layout pane inside an AJAX UpdatePanel and exposes it to the portal's
' administration, toolbar and integrity interfaces. CreateChildControls adds the UpdatePanel with
' this control as its ContentTemplate. The panel's template instantiation then calls
' InstantiateIn, which builds the PortalLayoutPane and subscribes to its LayoutChanged event.
' Admin field lists and toolbar controls are forwarded to that pane after EnsureChildControls,
' with empty results while it does not exist. A layout change discards the child controls and
' re-runs creation, giving a fresh UpdatePanel and layout pane.
Imports System
Imports System.Collections
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ShellTools

''' <summary>
''' Presents a web pane as a list of items
''' </summary>
<PortalPane.PortalPaneBlockTypeAttribute()> _
Public Class PortalAtlasPane
    Inherits UserControl
    Implements IPortalItemControl
    Implements IPortalAdminableControl
    Implements IPortalAdminableContainer
    Implements ISubLayoutPane
    Implements PortalPane.IPaneIntegrityChecker
    Implements IPortalAdminableToolbarControl
    Implements ITemplate

    ''' <summary>
    ''' Integrity checks for this pane and its children always pass; nothing is written to the
    ''' report.
    ''' </summary>
    Public Overridable Function CheckIntegrity(ByVal item As IPortalItem, ByVal report As PortalIntegrity.IntegrityReport) As Boolean Implements PortalPane.IPaneIntegrityChecker.CheckIntegrity
        Return True
    End Function

    Public Overridable Function CheckChildIntegrity(ByVal item As IPortalItem, ByVal childItem As IPortalItem, ByVal report As PortalIntegrity.IntegrityReport) As Boolean Implements PortalPane.IPaneIntegrityChecker.CheckChildIntegrity
        Return True
    End Function

    ''' <summary>
    ''' Created in InstantiateIn and replaced on every rebuild. It is Nothing until the UpdatePanel
    ''' has instantiated its template, which is why the admin members test it first.
    ''' </summary>
    Protected WithEvents m_layoutPane As PortalLayoutPane
    Private m_showMode As ISubLayoutPane.ShowModeTypes = ISubLayoutPane.ShowModeTypes.SHOW_NORMAL
    Private m_context As PortalData.DataContext

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub _
        Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles MyBase.Init
        InitializeComponent()
        'Put user code to initialize the page here
    End Sub

#Region " Administration Interface "
    Public ReadOnly Property GetAdminFieldList( _
         ByVal context As PortalData.DataContext _
         ) As ArrayList Implements IPortalAdminableControl.GetAdminFieldList
        Get
            ' Forces the UpdatePanel and layout pane to exist before delegating, since admin code
            ' may ask for fields before Load has run.
            EnsureChildControls()
            If Not m_layoutPane Is Nothing Then
                Dim fieldList As ArrayList = m_layoutPane.GetAdminFieldList(context)
                Dim styleMgr As PortalStyles = Me.PaneContext.Site.Styles
                ' Extends the list returned by the layout pane with a theme choice for this pane's
                ' own item, so the theme is edited alongside the layout's fields.
                fieldList.Add(styleMgr.CreateThemeChoice(PaneContext.Item, "Theme", PortalStyleTheme.AppearanceStyleTheme))
                Return fieldList
            Else
                Return New ArrayList()
            End If
        End Get
    End Property

    Public Sub EnumerateToolbarControls(ByVal toolbarControls As PortalToolbarControlCollection) Implements IPortalAdminableToolbarControl.EnumerateToolbarControls
        ' add in the pane
        EnsureChildControls()
        If Not m_layoutPane Is Nothing Then m_layoutPane.EnumerateToolbarControls(toolbarControls)
    End Sub

    Public ReadOnly Property GetSubItemAdminFieldList( _
            ByVal item As IPortalItem, _
            ByVal context As PortalData.DataContext _
            ) As ArrayList Implements IPortalAdminableContainer.GetSubItemAdminFieldList
        Get
            EnsureChildControls()
            If Not m_layoutPane Is Nothing Then
                Return m_layoutPane.GetSubItemAdminFieldList(item, context)
            Else
                Dim fieldList As ArrayList = New ArrayList
                Return fieldList
            End If
        End Get
    End Property

    Function SubItemAdminChanged( _
            ByVal item As IPortalItem _
            ) As Boolean _
        Implements IPortalAdminableContainer.SubItemAdminChanged
        Return False
    End Function

    Function AdminChanged() _
            As Boolean _
        Implements IPortalAdminableControl.AdminChanged
        Return False
    End Function

    Public Sub LayoutChanged( _
        ByVal sender As Object, _
        ByVal e As ILayoutPane.LayoutChangedEventArgs _
        )
        ' rebuild the panes
        PortalHelper.DisposeOfControls(Me)
        ' Clearing the flag makes EnsureChildControls call CreateChildControls again instead of
        ' returning early after the old controls were discarded.
        Me.ChildControlsCreated = False
        EnsureChildControls()
    End Sub
#End Region

    Public Property ShowMode() As ISubLayoutPane.ShowModeTypes Implements ISubLayoutPane.ShowMode
        Get
            Return m_showMode
        End Get
        Set(ByVal Value As ISubLayoutPane.ShowModeTypes)
            m_showMode = Value
        End Set
    End Property
    Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalPane.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property


    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        EnsureChildControls()
    End Sub


    Protected Overrides Sub CreateChildControls()
        ' set everything up
        Dim up As New UpdatePanel
        up.ContentTemplate = Me
        ' Conditional mode with ChildrenAsTriggers off means postbacks from controls inside the
        ' panel do not refresh it by themselves; the panel updates only through triggers or an
        ' explicit update.
        up.UpdateMode = UpdatePanelUpdateMode.Conditional
        up.ChildrenAsTriggers = False
        up.ID = "up"
        Controls.Add(up)
        Me.ChildControlsCreated = True
    End Sub

    Public Sub InstantiateIn(ByVal container As System.Web.UI.Control) Implements System.Web.UI.ITemplate.InstantiateIn
        ' create layout pane

        m_layoutPane = New PortalLayoutPane

        m_layoutPane.ID = "l"
        ' ShowMode is copied once, so changing it later does not reach an existing layout pane
        ' until the controls are rebuilt.
        m_layoutPane.ShowMode = ShowMode
        ' The child context shares this pane's item and names the layout pane as its control.
        ' PaneContext must already be set, or reading its Item fails.
        m_layoutPane.PaneContext = New PortalData.DataContext( _
           PaneContext, _
           PaneContext.Item, _
           Nothing, _
           m_layoutPane)
        ' Each rebuild creates a new layout pane and attaches a new handler to it, so a layout
        ' change always triggers another rebuild of this pane.
        AddHandler m_layoutPane.LayoutChanged, AddressOf LayoutChanged

        container.Controls.Add(m_layoutPane)
    End Sub

End Class
