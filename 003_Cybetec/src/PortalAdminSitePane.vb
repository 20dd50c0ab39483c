' Hosts the admin view of a portal site inside another site, acting as the IPortalSite and
' IPortalSessionContext for its child controls. Most members forward to the invoking site or
' session context, but the admin item repository, item URLs and the choice of admin page are
' handled here. The invoking site and session context must be assigned before OnLoad runs. OnLoad
' finds the site item, names the admin site and loads its repository lazily through
' AdminSiteItems, then picks the admin page, whose name view state keeps across postbacks.
' LoadPageFrame then builds the navigation control and the pane, and "action" navigation events go
' to the matching action sites.
Imports System.Collections
Imports System.Xml.XPath
Imports System.Web
Imports System.Web.UI.Page
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls


  
Public Class PortalAdminSitePane
    Inherits UserControl
    Implements IPortalSite, IPortalSessionContext, IPortalAdminableContainer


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


    Protected WithEvents PageFrameCtrl As Control
    Private pageFrame As IPortalFrame
    Private pageTabContainer As IPortalTabContainer
    ''' <summary>
    ''' Created only in LoadPageFrame, so BuildUrlToItem and BuildUrlToItemAction work only after
    ''' OnLoad has reached that call.
    ''' </summary>
    Protected WithEvents NavigateCtrl As PortalNavigateCtrl

    Protected m_siteItem As IPortalItem
    ''' <summary>
    ''' Root item of the admin site. Its active children are the candidate admin pages, and it
    ''' becomes the item of the pane's data context.
    ''' </summary>
    Protected siteAdminItem As IPortalItem
    Protected pageItem As IPortalItem
    Protected pageFramePane As PortalPane

    Public siteItemName As String
    ''' <summary>
    ''' Written only by the AdminSiteItems getter, and only after that getter has found the admin
    ''' site.
    ''' </summary>
    Private m_adminSiteItemName As String
    ''' <summary>
    ''' Taken from the site item's "AdminSite" value in OnLoad, with "Admin._AdminSite" as the
    ''' default. AdminSiteItems reads it on first access, so it must be set before that.
    ''' </summary>
    Private m_adminSiteName As String

    ''' <summary>
    ''' The method name is compared in lower case, so "Action" and "ACTION" both match. Each action
    ''' site found for the event path runs the named action. Events with any other method are
    ''' ignored.
    ''' </summary>
    Protected Overridable Sub NavigateCtrl_Navigate(ByVal sender As Object, ByVal e As PortalNavigateCtrl.NavigateEventArgs) Handles NavigateCtrl.Navigate
        Select Case e.Method.ToLower()
            Case "action"
                Dim ActionSite As IPortalActionSite

                For Each ActionSite In ActionSites.FindSites(e.Path)
                    ActionSite.PerformAction(e.Name)
                Next

        End Select

    End Sub

    '===========================================================================================================================================
    'Site Code
    Private Sub LoadPageFrame()
        NavigateCtrl = New PortalNavigateCtrl
        NavigateCtrl.ID = "NAV"
        Me.Controls.Add(NavigateCtrl)
        ' The pane's data context pairs the invoking pane context with the admin root item, so the
        ' pane renders the admin site's content rather than the host site's.
        pageFramePane = New PortalPane(Me, New PortalData.DataContext(Me.InvokingPaneContext, siteAdminItem, Nothing, Nothing), ISubLayoutPane.ShowModeTypes.SHOW_NORMAL, PortalFieldTypes.All)
        Me.Controls.Add(pageFramePane)
    End Sub

    Private Sub LoadPanes()
    End Sub


    Protected Overrides Sub LoadViewState(ByVal viewstate As Object)
        ' Cast the saved state into an array of objects.
        Dim objarr As Object() = CType(viewstate, Object())
        ' First call the base object's method,
        ' which will load any view state associated with this control.
        MyBase.LoadViewState(objarr(0))
        ' Slot 1 holds the page name that SaveViewState stored. On a postback view state is loaded
        ' before OnLoad, so OnLoad sees the page chosen on the previous request.
        PageItemName = CStr(objarr(1))
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' A bound of 1 gives two slots: 0 for the base state and 1 for the page name.
        ' LoadViewState reads the same slots, so the two layouts must change together.
        Dim objarr(1) As Object
        ' First call the base object's method.
        objarr(0) = MyBase.SaveViewState()
        objarr(1) = PageItemName
        Return objarr
    End Function

    Protected WithEvents PageFramePlaceHolder As System.Web.UI.WebControls.PlaceHolder

    Protected AdminContainer As System.Web.UI.HtmlControls.HtmlGenericControl
    Public siteStyles As PortalStyles

    Protected m_invokingSite As IPortalSite
    Protected m_invokingSessionContext As IPortalSessionContext
    ''' <summary>
    ''' Combined with the admin root item to build the pane's data context in LoadPageFrame.
    ''' </summary>
    Protected m_invokingPaneContext As PortalData.DataContext

    Public Property InvokingSite() As IPortalSite
        Get
            Return m_invokingSite
        End Get
        Set(ByVal Value As IPortalSite)
            m_invokingSite = Value
        End Set
    End Property

    Public Property InvokingSessionContext() As IPortalSessionContext
        Get
            Return m_invokingSessionContext
        End Get
        Set(ByVal Value As IPortalSessionContext)
            m_invokingSessionContext = Value
        End Set
    End Property

    Public Property InvokingPaneContext() As PortalData.DataContext
        Get
            Return m_invokingPaneContext
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_invokingPaneContext = Value
        End Set
    End Property

    ''' <summary>
    ''' An empty string means no page has been chosen yet. OnLoad then falls back to the first
    ''' suitable child of the admin root.
    ''' </summary>
    Protected m_pageItemName As String = ""

    Public Property PageItemName() As String
        Get
            Return m_pageItemName
        End Get
        Set(ByVal Value As String)
            m_pageItemName = Value
        End Set
    End Property

    Public Property SiteItem() As IPortalItem Implements IPortalSite.SiteItem
        Get
            Return m_siteItem
        End Get
        Set(ByVal Value As IPortalItem)
            m_siteItem = Value
        End Set
    End Property

    Protected m_siteinfo As PortalSites.SiteInfo
    Protected m_adminItems As IPortalItemRepository



    ''' <summary>
    ''' Order matters here. The site item must exist, the admin site name must be set before
    ''' AdminSiteItems is first read, and the page must be chosen before the frame is built.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Dim child As IPortalItem
        MyBase.OnLoad(e)

        siteItemName = InvokingSite.SiteInfo.Name
        SiteItem = SiteItems.ItemByName(SiteInfo.Name)
        ' With no matching site item OnLoad stops here, so no navigation control or pane is
        ' created on this request.
        If SiteItem Is Nothing Then Exit Sub

        m_adminSiteName = SiteItem.Value("AdminSite", "Admin._AdminSite")
        ' VB evaluates the AdminSiteItems getter before the argument. That getter loads the
        ' repository and sets m_adminSiteItemName, so the lookup uses "AdminSettingsPage" once the
        ' admin site is found.
        siteAdminItem = AdminSiteItems.ItemByName(m_adminSiteItemName)

        If PageItemName <> "" Then
            pageItem = AdminSiteItems.ItemByName(PageItemName)
            ' A page restored from view state that the user may no longer open is dropped. Its
            ' name is cleared so the fallback below picks another page.
            If pageItem IsNot Nothing AndAlso pageItem.IsAccessable = False Then
                pageItem = Nothing
                PageItemName = ""
            End If
        End If

        If PageItemName = "" Then
            ' Takes the first active child that is both accessible and of subtype "Page". Example:
            ' children A (a Page the user cannot access), B (accessible, another subtype) and C
            ' (an accessible Page) give C.
            For Each child In siteAdminItem.Children(PortalItemState.Active)
                If child.IsAccessable AndAlso PortalItemHelper.GetSubType(child) = "Page" Then
                    PageItemName = child.ItemName
                    ' Also writes the choice to the "$AdminPage" selector of the invoking session
                    ' context.
                    Selectors("$AdminPage").Value = child.ItemName
                    Exit For
                End If
            Next
        End If

        LoadPageFrame()
    End Sub

    Public ReadOnly Property GetSubItemAdminFieldList(ByVal item As Cybetec.IPortalItem, ByVal context As Cybetec.PortalData.DataContext) As System.Collections.ArrayList Implements IPortalAdminableContainer.GetSubItemAdminFieldList
        Get
            Dim col As New ArrayList
            ' Admin-able root items get a single client-side button with the close icon and a
            ' no-op javascript link. Otherwise the returned list is empty.
            If siteAdminItem.IsAdminable Then
                Dim clientsidebuttoncollapse As New PortalFieldClientSideButton(item, "dummy", Nothing, "Styles/Standard/Layout/Icons/close.gif", "", "javascript: void(0);")
                col.Add(clientsidebuttoncollapse)
            End If
            Return col
        End Get
    End Property


    Public Function SubItemAdminChanged(ByVal item As IPortalItem) As Boolean Implements Cybetec.IPortalAdminableContainer.SubItemAdminChanged

    End Function

    ''' <summary>
    ''' From here most IPortalSite members forward unchanged to the invoking site. Popups, page
    ''' changes, reloads and failure reports are therefore handled by the host, not by this pane.
    ''' </summary>
    Public Sub ReportFailure(ByVal failureTask As String, Optional ByVal ex As System.Exception = Nothing, Optional ByVal informUser As Boolean = True) Implements IPortalSite.ReportFailure
        Me.InvokingSite.ReportFailure(failureTask, ex, informUser)
    End Sub

    Public Function ChangePage(ByVal pageName As String, Optional ByVal sitename As String = Nothing, Optional ByVal options As PortalNavigateOptions = PortalNavigateOptions.Normal) As Boolean Implements IPortalSite.ChangePage
        Return Me.InvokingSite.ChangePage(pageName, sitename, options)
    End Function

    Public Sub ReloadPageNow() Implements IPortalSite.ReloadPageNow
        Me.InvokingSite.ReloadPageNow()
    End Sub

    Public Sub ReloadPage() Implements IPortalSite.ReloadPage
        Me.InvokingSite.ReloadPage()
    End Sub

    Public Sub LaunchBrowser(ByVal url As String, ByVal target As String, ByVal dataType As Cybetec.IPortalSite.Format) Implements Cybetec.IPortalSite.LaunchBrowser
        Me.InvokingSite.LaunchBrowser(url, target, dataType)
    End Sub

    Public Sub LaunchPopup(ByVal url As String, ByVal target As String, ByVal width As Integer, ByVal height As Integer, ByVal title As Boolean, ByVal resizable As Boolean, ByVal scrollable As Boolean, ByVal options As String) Implements Cybetec.IPortalSite.LaunchPopup
        Me.InvokingSite.LaunchPopup(url, target, width, height, title, resizable, scrollable, options)
    End Sub

    Public Sub AddPopup(ByVal ctrl As System.Web.UI.Control) Implements Cybetec.IPortalSite.AddPopup
        Me.InvokingSite.AddPopup(ctrl)
    End Sub

    Public Property AdminRequired() As Boolean Implements Cybetec.IPortalSite.AdminRequired
        Get
            Return Me.InvokingSite.AdminRequired
        End Get
        Set(ByVal Value As Boolean)
            Me.InvokingSite.AdminRequired = Value
        End Set
    End Property

    Public Sub ChangeAdminPage(ByVal pageName As String, Optional ByVal item As IPortalItem = Nothing) Implements Cybetec.IPortalSite.ChangeAdminPage
        Me.InvokingSite.ChangeAdminPage(pageName, item)
    End Sub

    Public Property AdminItem() As IPortalItem Implements Cybetec.IPortalSite.AdminItem
        Get
            Return Me.InvokingSite.AdminItem
        End Get
        Set(ByVal Value As IPortalItem)
            Me.InvokingSite.AdminItem = Value
        End Set
    End Property

    Public Function BuildUrlToItem(ByVal context As Cybetec.PortalData.DataContext) As String Implements Cybetec.IPortalSite.BuildUrlToItem
        Dim x As String = ""
        Dim navUrl As String
        Dim xpath As String
        ' A non-empty NavigateUrl wins over portal navigation. For example, "news.aspx" returns
        ' "javascript:window.location='news.aspx';".
        navUrl = context.Item.Value("NavigateUrl")
        If navUrl <> "" Then Return "javascript:window.location='" & navUrl & "';"
        xpath = PortalItemHelper.BuildPathToItem(context)
        ' Otherwise the path to the item goes to the navigation control, together with the site
        ' name read from the session.
        Return NavigateCtrl.BuildUrl(context, Name, xpath)
    End Function

    Public Function BuildUrlToItemAction(ByVal context As Cybetec.PortalData.DataContext, ByVal action As Cybetec.PortalAction) As String Implements Cybetec.IPortalSite.BuildUrlToItemAction
        ' Action URLs also go through this pane's navigation control, so they are handled by
        ' NavigateCtrl_Navigate here.
        Return NavigateCtrl.BuildActionUrl(context, action, PortalItemHelper.BuildPathToItem(context))
    End Function

    Public Function BuildUrlToSitePage(ByVal context As PortalData.DataContext, ByVal sitename As String, ByVal pagename As String, ByVal format As Cybetec.IPortalSite.Format) As String Implements Cybetec.IPortalSite.BuildUrlToSitePage
        Return Me.InvokingSite.BuildUrlToSitePage(context, sitename, pagename, format)
    End Function

    Public Function BuildUrlToResource(ByVal context As Cybetec.PortalData.DataContext, ByVal resUrl As String, ByVal format As Cybetec.IPortalSite.Format) As String Implements Cybetec.IPortalSite.BuildUrlToResource
        Return Me.InvokingSite.BuildUrlToResource(context, resUrl, format)
    End Function

    Public Function BuildUrlToResource(ByVal context As PortalData.DataContext, ByVal siteinfo As PortalSites.SiteInfo, ByVal areaname As String, ByVal pathFilename As String, ByVal datatype As Cybetec.IPortalSite.Format) As String Implements Cybetec.IPortalSite.BuildUrlToResource
        Return Me.InvokingSite.BuildUrlToResource(context, siteinfo, areaname, pathFilename, datatype)
    End Function

    Public Function BuildUrlToItemContents(ByVal context As PortalData.DataContext, ByVal item As IPortalItem, ByVal dataType As IPortalSite.Format) As String Implements IPortalSite.BuildUrlToItemContents
        Return Me.InvokingSite.BuildUrlToItemContents(context, item, dataType)
    End Function

    Public Function GetResourceUrlFromUrl(ByVal context As Cybetec.PortalData.DataContext, ByVal Url As String, ByRef datatype As Cybetec.IPortalSite.Format) As String Implements Cybetec.IPortalSite.GetResourceUrlFromUrl
        Return Me.InvokingSite.GetResourceUrlFromUrl(context, Url, datatype)
    End Function

    Public ReadOnly Property SiteInfo() As Cybetec.PortalSites.SiteInfo Implements Cybetec.IPortalSite.SiteInfo
        Get
            Return Me.InvokingSite.SiteInfo
        End Get
    End Property

    Public ReadOnly Property SiteItems() As Cybetec.IPortalItemRepository Implements Cybetec.IPortalSite.SiteItems
        Get
            Return Me.InvokingSite.SiteItems
        End Get
    End Property

    Public ReadOnly Property AdminSiteItems() As Cybetec.IPortalItemRepository
        Get
            Dim adminSiteInfo As PortalSites.SiteInfo
            ' The repository is built once and cached. If the named admin site does not exist, the
            ' cache stays Nothing and each later access tries again.
            If m_adminItems Is Nothing Then
                adminSiteInfo = PortalSites.Sites(m_adminSiteName)
                If adminSiteInfo IsNot Nothing Then
                    Dim sitestate As New PortalSites.SiteState(Me)
                    ' The site state wraps this control, so the admin repository sees this pane as
                    ' its site.
                    m_adminItems = adminSiteInfo(sitestate, False)
                    m_adminSiteItemName = "AdminSettingsPage"
                End If
            End If
            Return m_adminItems
        End Get
    End Property

    Public ReadOnly Property ActionSites() As Cybetec.PortalActionSitesCollection Implements Cybetec.IPortalSite.ActionSites
        Get
            Return Me.InvokingSite.ActionSites
        End Get
    End Property

    Public ReadOnly Property Styles() As Cybetec.PortalStyles Implements Cybetec.IPortalSite.Styles
        Get
            Return Me.InvokingSite.Styles
        End Get
    End Property

    Public ReadOnly Property Scripts() As PortalScript.ClientScriptCollection Implements IPortalSite.Scripts
        Get
            Return Me.InvokingSite.Scripts
        End Get
    End Property

    Public ReadOnly Property SelectorsItem() As Cybetec.IPortalItem Implements Cybetec.IPortalSessionContext.SelectorsItem
        Get
            Return Me.InvokingSessionContext.SelectorsItem
        End Get
    End Property

    Public ReadOnly Property Selectors() As Cybetec.PortalSelectorList Implements Cybetec.IPortalSessionContext.Selectors
        Get
            Return Me.InvokingSessionContext.Selectors
        End Get
    End Property

    Public ReadOnly Property InternalSelectors() As Cybetec.PortalSelectorList Implements Cybetec.IPortalSessionContext.InternalSelectors
        Get
            Return Me.InvokingSessionContext.InternalSelectors
        End Get
    End Property

    Public ReadOnly Property SecurityDomain() As Cybetec.PortalSites.DomainInfo Implements Cybetec.IPortalSessionContext.SecurityDomain
        Get
            Return Me.m_invokingSessionContext.SecurityDomain
        End Get
    End Property


    Public ReadOnly Property Pages() As System.Collections.IList Implements IPortalSite.Pages
        Get
            Return Me.InvokingSite.Pages()
        End Get
    End Property


    Public Property Name() As String Implements IPortalSite.Name
        Get
            ' The name comes from the "CurrentSite" session entry, and the setter discards any
            ' value assigned.
            Return CType(Session.Item("CurrentSite"), String)
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' A new table is created for each control instance, so nothing cached here lasts beyond the
    ''' instance.
    ''' </summary>
    Private m_instanceCache As New Hashtable
    Public ReadOnly Property InstanceCache() As System.Collections.Hashtable Implements Cybetec.IPortalSite.InstanceCache
        Get
            Return m_instanceCache
        End Get
    End Property


End Class
