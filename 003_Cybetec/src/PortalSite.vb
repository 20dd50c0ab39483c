Imports System.IO
Imports System.Configuration
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Xml
Imports System.Xml.XPath
Imports System.Web
Imports System.Web.Services.Protocols
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

''' <summary>
''' Serves every request to the portal entry page: it works out the site and page from the path,
''' query, posted fields and the user's stored selectors, then either streams file, connector,
''' sitemap or XML output or builds a frame pane with a page pane inside it. On a first load the
''' order is SetSite, PortalUser.Authenticate, LoadSelectors (Login, then Params, then UrlParams),
''' InitSite, SetAdminItemID and LoadPage; on a postback, Name, PageItemName, PageFormat and the
''' serialized selectors come back from view state instead. LoadPage calls LoadPageFrame and then
''' LoadPanes, and both read the shared fields m_siteinfo, m_items, SiteItem and m_pageItem. Script
''' text gathered in OnLoadCommands while handling the request is written into the page's _onload
''' function in OnPreRender.
''' </summary>
Public Class PortalSite
    Inherits PortalSiteBase
    Implements IPortalSite, IPortalSessionContext, IPortalItemControl

    ''' <summary>
    ''' Query keys are compared in lower case, so "Page=" and "PAGE=" both match. LoadSelectors
    ''' turns "page" and "site" into redirect targets and skips the other reserved keys, so none of
    ''' these keys becomes a "?" selector.
    ''' </summary>
    Private Shared reservedUrlParams As String() = {"page", "site", "format", "__selectors"}

    ''' <summary>
    ''' OnLoad compares this marker with the second path segment to send file browser connector
    ''' calls down their own branch, before any page handling.
    ''' </summary>
    Public Const FCKFilePath As String = "$FCKeditorConnector"
    ''' <summary>
    ''' Used as the form action and as the base of site and page URLs, so postbacks and built links
    ''' always return to this page.
    ''' </summary>
    Public Const EntryPage As String = "PortalSite.aspx"

    ''' <summary>
    ''' Holds the frame pane's SubPane as it was when the frame was built. LoadPanes compares it
    ''' with the current SubPane to detect that the frame was rebuilt.
    ''' </summary>
    Protected WithEvents PageFrameCtrl As Control
    ''' <summary>
    ''' These two fields are set only when the frame's sub pane implements IPortalFrame. LoadPage
    ''' and LoadPanes skip their frame work while they are Nothing.
    ''' </summary>
    Dim pageFrame As IPortalFrame
    Dim pageTabContainer As IPortalTabContainer

    ' Site Item - recently renamed from Page
    Protected m_siteItem As IPortalItem
    Public Property SiteItem() As IPortalItem Implements IPortalSite.SiteItem
        Get
            ' Reads the root item that LoadPageFrame builds the frame from.
            Return m_siteItem
        End Get
        Set(ByVal Value As IPortalItem)
            m_siteItem = Value
            ' Each assignment replaces the pane context with a new one bound to this item.
            ' DataContext objects created before the change keep the old item, and SetSite
            ' assigning Nothing leaves a context with no item.
            m_paneContext = New PortalData.DataContext(Me, Me, Value, Nothing)
        End Set
    End Property

    ' PageFrame is a PortalPane
    Protected pageFramePane As PortalPane

    ''' <summary>
    ''' Both fields are reassigned in LoadSelectors from the current selector list, so their event
    ''' handlers follow whichever selector objects the list holds.
    ''' </summary>
    Protected WithEvents m_adminItemSelector As PortalSelector
    Protected WithEvents m_pageSelector As PortalSelector
    ''' <summary>
    ''' Collects JavaScript statements (window.open, location changes) during the request.
    ''' OnPreRender wraps them in the _onload function, so appending after PreRender has no effect.
    ''' </summary>
    Dim m_onLoadCommands As String
    Public Property OnLoadCommands() As String
        Get
            Return m_onLoadCommands
        End Get
        Set(ByVal Value As String)
            m_onLoadCommands = Value
        End Set
    End Property

    ' CONSTRUCTOR

    Public Sub New()
        MyBase.New()
    End Sub

    Protected WithEvents ContentAdminPrefixPlaceHolder As PlaceHolder
    Protected WithEvents ContentAdminPostfixPlaceHolder As PlaceHolder

    ' Site Name - is bound to Site Selector
    Dim m_siteName As String = Nothing
    Property Name() As String Implements IPortalSite.Name
        Get
            Return m_siteName
        End Get
        Set(ByVal Value As String)
            m_siteName = Value
        End Set
    End Property

    ' Page Name - is bound to Page Selector
    Protected m_pageItemName As String
    Property PageItemName() As String
        Get
            Return m_pageItemName
        End Get
        Set(ByVal Value As String)
            m_pageItemName = Value
        End Set
    End Property
    ''' <summary>
    ''' Wired to SelectorChanging on the page selector. It looks the new value up in SiteItems and
    ''' keeps that item's name, or clears the name when no item matches.
    ''' </summary>
    Protected Sub m_pageSelector_SelectorChanged(ByVal sender As Object, ByVal sca As IPortalSelectable.SelectorChangedEventArgs) Handles m_pageSelector.SelectorChanging
        m_pageItem = SiteItems(sca.Value)
        If (Not (m_pageItem Is Nothing)) Then
            m_pageItemName = m_pageItem.ItemName
        Else
            m_pageItemName = ""
        End If
    End Sub

    ' Format - is specified in URL or derived from it
    Protected m_pageFormat As IPortalSite.Format = IPortalSite.Format.Normal
    Property PageFormat() As IPortalSite.Format
        Get
            Return m_pageFormat
        End Get
        Set(ByVal Value As IPortalSite.Format)
            m_pageFormat = Value
        End Set
    End Property
    Protected Overrides Function SaveViewState() As Object
        ' The array order (base state, Name, PageItemName, PageFormat, selectors) must match the
        ' indexes read back in LoadViewState.
        Return New Object() {MyBase.SaveViewState, Name, PageItemName, PageFormat, m_selectorList.Serialize()}
    End Function
    ''' <summary>
    ''' Holds the serialized selectors from view state until LoadSelectors(Params) uses them. When
    ''' present they take precedence over the posted selector field.
    ''' </summary>
    Private m_selectorValues As Object() = Nothing
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        Dim statearray As Object() = savedState
        ' Index 0 is handed back to the base class; indexes 1 to 4 restore this page's fields in
        ' the order SaveViewState wrote them.
        MyBase.LoadViewState(statearray(0))
        Name = statearray(1)
        PageItemName = statearray(2)
        PageFormat = statearray(3)
        m_selectorValues = statearray(4)
    End Sub

    Public Enum SelectorSource
        Params
        Login
        UrlParams
    End Enum
    ''' <summary>
    ''' Fills the selector list from one source. For Login, the user's stored selectors come from
    ''' PortalUser and may set the site and page to redirect to. For Params, view state is used if
    ''' present, otherwise the posted selector field decoded with LosFormatter. For UrlParams, each
    ''' query key is used. Whatever the source, the admin item, page and culture selectors are then
    ''' bound again.
    ''' </summary>
    Protected Sub LoadSelectors(ByVal source As SelectorSource, ByRef redirSite As String, ByRef redirPage As String)
        Select Case source
            Case SelectorSource.Login
                PortalUser.GetSelectors(PaneContext, Context.User.Identity.Name, Selectors, redirSite, redirPage)
            Case SelectorSource.Params
                If (Not (m_selectorValues) Is Nothing) Then
                    m_selectorList.DeSerialize(m_selectorValues)
                Else
                    Dim selectorencoded As String = Request.Params(SELECTORS_FIELD)
                    If (Not (selectorencoded) Is Nothing AndAlso selectorencoded.Length > 0) Then
                        m_selectorList.DeSerialize(New LosFormatter().Deserialize(selectorencoded))
                    End If
                End If
            Case SelectorSource.UrlParams
                Dim idx As Integer
                For idx = 0 To Request.QueryString.Count - 1
                    ' Non-reserved keys are stored as selectors named "?" plus the lowercased key,
                    ' so "?Color=red" becomes selector "?color" with value "red".
                    Dim key As String = Request.QueryString.Keys(idx).ToLower()

                    If (Array.IndexOf(reservedUrlParams, key) < 0) Then
                        Selectors.SetSetting("?" & key, Request.QueryString.Item(idx), Nothing)
                    Else
                        If (key = "page") Then
                            redirPage = Request.QueryString.Item(idx)
                        ElseIf (key = "site") Then
                            redirSite = Request.QueryString.Item(idx)
                        End If
                    End If
                Next
        End Select

        ' Assigning the WithEvents fields moves the AdminSelector_Change and m_pageSelector
        ' handlers onto the selector objects now in the list, so changes made after loading are
        ' heard.
        m_adminItemSelector = Selectors(ADMIN_ITEM_SELECTOR)
        m_pageSelector = Selectors(PAGE_SELECTOR_NAME)
        ' Runs after every load so a Culture selector brought in by any source sets the thread's
        ' UI culture straight away.
        SetCulture()
    End Sub
    Protected Sub LoadSelectors(ByVal source As SelectorSource)
        ' Literal Nothing arguments passed ByRef become temporaries, so any redirect site or page
        ' found by this call is discarded.
        Me.LoadSelectors(source, Nothing, Nothing)
    End Sub


    Public Sub GetSelectorsParam(ByRef ParamName As String, ByRef ParamValue As String)
        ' Hands this site's own selector list to the shared base routine, which fills in the
        ' parameter name and value.
        PortalSiteBase.GetSelectorsParam(ParamName, ParamValue, Nothing, m_selectorList)
    End Sub

    Protected m_siteinfo As PortalSites.SiteInfo
    ReadOnly Property SiteInfo() As PortalSites.SiteInfo Implements IPortalSite.SiteInfo
        Get
            Return m_siteinfo
        End Get
    End Property

    ' DOMAIN INFO (set explicitly or gotten from SiteInfo
    Protected m_domaininfo As PortalSites.DomainInfo = Nothing
    ReadOnly Property DomainInfo() As PortalSites.DomainInfo
        Get
            ' A domain set explicitly wins; otherwise the domain of the current site is used, and
            ' the result is Nothing when neither exists.
            If (m_domaininfo Is Nothing AndAlso Not (m_siteinfo Is Nothing)) Then
                Return m_siteinfo.Domain
            Else
                Return m_domaininfo
            End If
        End Get
    End Property

    ' DATA CONTEXT

    Private m_paneContext As PortalData.DataContext = New PortalData.DataContext(Me, Me, Nothing, Nothing)
    ''' <summary>
    ''' Every pane built by this page gets a context derived from this one, so it must be bound to
    ''' the site item (through SiteItem) before panes are created.
    ''' </summary>
    Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
        Get
            Return m_paneContext
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_paneContext = Value
        End Set
    End Property

    ' ACTION SITES
    Private m_actionSites As PortalActionSitesCollection = New PortalActionSitesCollection()
    ReadOnly Property ActionSites() As PortalActionSitesCollection Implements IPortalSite.ActionSites
        Get
            Return m_actionSites
        End Get
    End Property

    ' NAVIGATION SIGNALS
    Protected WithEvents _NavigateSignal As TextBox

    ' SITE STYLES
    Private m_siteStyles As PortalStyles
    ReadOnly Property Styles() As PortalStyles Implements IPortalSite.Styles
        Get
            ' Holds the per-request styles instance assigned in Page_Init, so this returns Nothing
            ' if read before Init.
            Return m_siteStyles
        End Get
    End Property

    ' SITE SCRIPTS
    Private m_siteScripts As PortalScript.ClientScriptCollection = New PortalScript.ClientScriptCollection()
    ReadOnly Property Scripts() As PortalScript.ClientScriptCollection Implements IPortalSite.Scripts
        Get
            Return m_siteScripts
        End Get
    End Property
    ' SELECTOR LISTS (for this specific site)
    Private m_selectorList As PortalSelectorList = New PortalSelectorList(Me)
    Private m_internalSelectorList As PortalSelectorList = New PortalSelectorList(Me)
    Private m_selectorItem As PortalSelectorListItem

    ' SITE SELECTOR ITEM
    ReadOnly Property SelectorsItem() As IPortalItem Implements IPortalSessionContext.SelectorsItem
        Get
            Dim selectorItem As IPortalItem
            If (m_selectorItem Is Nothing) Then
                m_selectorItem = New PortalSelectorListItem(SiteInfo, m_selectorList)
            End If
            selectorItem = m_selectorItem
            Return selectorItem
        End Get
    End Property
    ReadOnly Property Selectors() As PortalSelectorList Implements IPortalSessionContext.Selectors
        Get
            If (m_selectorItem Is Nothing) Then
                m_selectorItem = New PortalSelectorListItem(Nothing, m_selectorList)
            End If
            ' Whichever of the two getters runs first creates the shared item; either way it wraps
            ' the same m_selectorList.
            Return m_selectorItem.SelectorList
        End Get
    End Property
    ReadOnly Property InternalSelectors() As PortalSelectorList Implements IPortalSessionContext.InternalSelectors
        Get
            Return m_internalSelectorList
        End Get
    End Property
    ''' <summary>
    ''' When the site's domain names a separate user domain, users are checked against that domain;
    ''' otherwise against the site's own domain. SiteInfo must already be set by SetSite.
    ''' </summary>
    ReadOnly Property SecurityDomain() As PortalSites.DomainInfo Implements IPortalSessionContext.SecurityDomain
        Get
            If (Not (SiteInfo.Domain.Security Is Nothing) AndAlso Not (SiteInfo.Domain.Security.UserDomain = "")) Then
                Return PortalSites.Sites.Domains(SiteInfo.Domain.Security.UserDomain)
            Else
                Return SiteInfo.Domain
            End If
        End Get
    End Property

    ' CULTURE SELECTOR
    Private WithEvents m_cultureSelector As PortalSelector = Nothing
    ''' <summary>
    ''' A culture change sets the UI culture first and then rebuilds the page, so the panes are
    ''' created again under the new culture.
    ''' </summary>
    Protected Sub CultureSeletor_Changed(ByVal sender As Object, ByVal args As IPortalSelectable.SelectorChangedEventArgs) Handles m_cultureSelector.SelectorChanged
        SetCulture()
        ReloadPageNow()
    End Sub

    ' SITE ITEMS
    Protected m_items As IPortalItemRepository
    ''' <summary>
    ''' Items are loaded from SiteInfo on first use. SetSite clears m_items, so the next read loads
    ''' the repository of the newly chosen site; while no site is known this returns Nothing.
    ''' </summary>
    ReadOnly Property SiteItems() As IPortalItemRepository Implements IPortalSite.SiteItems
        Get
            If (m_items Is Nothing AndAlso Not (SiteInfo Is Nothing)) Then
                Dim siteState As PortalSites.SiteState = New PortalSites.SiteState(Me)
                m_items = SiteInfo.PortalItems(siteState, False)
            End If
            Return m_items
        End Get
    End Property

    ' ADMIN REQUESTED (via Selectors)
    Protected m_adminRequired As Boolean = False
    Public Property AdminRequired() As Boolean Implements IPortalSite.AdminRequired
        Get
            Return m_adminRequired
        End Get
        Set(ByVal Value As Boolean)
            m_adminRequired = Value
        End Set
    End Property
    Private m_adminSitePane As PortalAdminSitePane = Nothing

    ' ADMIN ITEM (via AdminItemID selector in forms)
    Public Property AdminItem() As IPortalItem Implements IPortalSite.AdminItem
        Get
            ' Values above zero name an item; ChangeAdminPage stores -1 for "no item", which makes
            ' this return Nothing. The setter needs a non-null item.
            If (m_adminItemSelector.Value > 0) Then
                Return FindAdminItem(PaneContext, m_adminItemSelector.Value)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As IPortalItem)
            m_adminItemSelector.Value = Value.ItemID
        End Set
    End Property

    ' PAGE AND URL CALCULATION
    ' called by 
    '   PORTAL - when switching sites..
    '   INHERITABLES - Navigate action, diagram connectors.. 
    Public Function BuildUrlToItem(ByVal context As PortalData.DataContext) As String Implements IPortalSite.BuildUrlToItem
        ' An item with a NavigateUrl value turns into a javascript: link to that address; any
        ' other item gets a portal URL built by NavigateCtrl from the site name and the item's
        ' path.
        Dim pathstr As String = ""
        Dim navigateUrl As String = context.Item.Value("NavigateUrl")
        If (navigateUrl <> "") Then
            Return "javascript:window.location='" & navigateUrl & "';"
        Else
            Dim pathToItem As String = PortalItemHelper.BuildPathToItem(context)
            Return NavigateCtrl.BuildUrl(context, Me.Name, pathToItem)
        End If
    End Function
    ' new style, called from PortalPane
    Public Function BuildUrlToItemAction(ByVal context As PortalData.DataContext, ByVal action As PortalAction) As String Implements IPortalSite.BuildUrlToItemAction
        ' Builds the path to the context's item and lets NavigateCtrl turn the action into a URL
        ' for that path.
        Dim pathToItem As String = PortalItemHelper.BuildPathToItem(context)
        Return NavigateCtrl.BuildActionUrl(context, action, pathToItem)
    End Function

    ' used to create the direct contents url for a page
    '   called from PortalNavigateCtrl.render 
    '     (to create the links to the out-the-box printable page directly from the page)
    Public Function BuildUrlToItemContents(ByVal context As PortalData.DataContext, ByVal item As IPortalItem, ByVal format As IPortalSite.Format) As String Implements IPortalSite.BuildUrlToItemContents
        ' Builds a relative URL from the site's name and the item's name. For site "Main", item
        ' "News" and format PageOnly the result is "PortalSite.aspx/Main/News?format=PageOnly",
        ' which OnLoad later reads back through PathInfo and the format parameter.
        Return "PortalSite.aspx/" & SiteInfo.Name & "/" & item.ItemName & "?format=" & format.ToString
    End Function

    Public Function BuildUrlToResource(ByVal context As PortalData.DataContext, ByVal resUrl As String, ByVal format As IPortalSite.Format) As String Implements IPortalSite.BuildUrlToResource
        ' Only strings in the portal's resource URL form are rewritten, via their site, area and
        ' path; any other URL is returned unchanged.
        If PortalFile.ResourceUrl.IsResourceUrl(resUrl) Then
            Dim navurl As New PortalFile.ResourceUrl(SiteInfo, resUrl, Nothing)
            Return BuildUrlToResource(context, navurl.SiteInfo, navurl.Area.Name, navurl.PathFilename, format)
        End If
        Return resUrl
    End Function

    Public Function BuildUrlToSitePage(ByVal context As PortalData.DataContext, ByVal sitename As String, ByVal pagename As String, ByVal format As IPortalSite.Format) As String Implements IPortalSite.BuildUrlToSitePage
        ' Delegates to the shared base routine, passing this site's selector list and the entry
        ' page name.
        Return PortalSiteBase.BuildUrlToSitePage(context, sitename, pagename, format, m_selectorList, EntryPage)
    End Function

    ' used to create the direct contents url below along a navigate connector to a page
    Public Function BuildUrlToResource(ByVal context As PortalData.DataContext, ByVal targetSite As PortalSites.SiteInfo, ByVal areaname As String, ByVal pathFilename As String, ByVal datatype As IPortalSite.Format) As String Implements IPortalSite.BuildUrlToResource
        Dim formatstr As String = ""
        ' Content and Normal are what OnLoad assumes when no format is given, so only other
        ' formats add a query. Download for site "Main", area "Files" and pathFilename "/a.pdf"
        ' gives "PortalSite.aspx/Main/Files/a.pdf?format=Download"; no separator is added between
        ' the area name and pathFilename.
        If (datatype <> IPortalSite.Format.Content AndAlso datatype <> IPortalSite.Format.Normal) Then formatstr = "?format=" & datatype.ToString
        Return "PortalSite.aspx/" & targetSite.Name & "/" & areaname & pathFilename & formatstr
    End Function
    Public Function GetResourceUrlFromUrl(ByVal context As PortalData.DataContext, ByVal UrlStr As String, ByRef datatype As IPortalSite.Format) As String Implements IPortalSite.GetResourceUrlFromUrl
        Dim urlonly As String = UrlStr
        Dim querystr As String = ""
        ' Only the first "?" splits the URL, so later question marks stay in the query part.
        Dim qqm As Integer = UrlStr.IndexOf("?"c)
        If (qqm >= 0) Then
            querystr = UrlStr.Substring(qqm + 1)
            urlonly = UrlStr.Substring(0, qqm)
        End If
        Const pattern As String = ".aspx/"
        ' Content is the result whenever no format parameter overrides it, including for URLs
        ' handled by the areas below.
        datatype = IPortalSite.Format.Content
        Dim aspxidx As Object = urlonly.IndexOf(pattern)
        If (aspxidx >= 0) Then
            Dim restpath As String = System.Web.HttpUtility.UrlDecode(urlonly.Substring(aspxidx + pattern.Length))
            For Each qvar As String In querystr.Split("&"c)
                Dim qvlist As String() = qvar.Split("="c)
                ' The key match ignores case, but Enum.Parse without ignoreCase needs the format
                ' value spelled exactly as the member name.
                If (String.Compare(qvlist(0), "format", True) = 0) Then datatype = System.Enum.Parse(GetType(IPortalSite.Format), qvlist(1))
            Next
            Dim bssp As String() = restpath.Split("/"c)
            For idxs As Integer = 0 To bssp.Length - 1
                bssp(idxs) = System.Web.HttpUtility.UrlEncode(bssp(idxs))
            Next
            restpath = String.Join("/", bssp)
            Return "pres://" & restpath
        End If

        Dim areastr As String = ""
        Dim matcharea As PortalFile.Area = Nothing
        Dim matchpath As String = ""
        Dim ar As PortalFile.Area
        For Each ar In SiteInfo.AvailableAreas
            If (ar.ParseUrl(context, UrlStr, areastr, datatype)) Then
                ' When several areas accept the URL, the one leaving the shortest area-relative
                ' path is kept.
                If (matcharea Is Nothing OrElse areastr.Length < matchpath.Length) Then
                    matcharea = ar
                    matchpath = areastr
                End If
            End If
        Next
        If (Not matcharea Is Nothing) Then
            Return New PortalFile.ResourceUrl(SiteInfo, matcharea, "", matchpath).ToString
        End If

        Return ""
    End Function

    ' called by PortalAdminSitePane command code (for failure reporting)
    Private Sub DisplayErrorPage(ByVal err As FatalError, ByVal problemsitename As String)

        ' Defaults to site "Default" if the failing name cannot be parsed. ParseSiteID returning
        ' False leaves the page untouched.
        Dim newsitename As String = "Default"
        Dim newsiteid As String = String.Empty
        If (PortalSites.Sites.ParseSiteID(problemsitename, newsitename, newsiteid, "Default")) Then
            ' For a site other than Admin, the failing site's qualified name and the error go into
            ' the SiteID and Error selectors, then ChangePage goes to page "<error>ErrorPage" in
            ' site "Admin.Errors". For example, SiteNotFound leads to page
            ' "SiteNotFoundErrorPage", which has no dot, so ResolveQualifiedPageName leaves it
            ' alone.
            If (newsitename <> "Admin") Then

                Selectors("SiteID").Value = PortalSites.Sites.GetQualifiedName(newsiteid)
                Selectors("Error").Value = err.ToString()

                ' place a module that loads and displays all error info
                ChangePage(err.ToString() & "ErrorPage", "Admin.Errors", PortalNavigateOptions.Normal)
            Else
                ' an error on the Admin site itself cannot be shown on an error page
                Throw New System.Exception("An error occured involving an Admin Site - " & problemsitename & vbCrLf & err.ToString)
            End If
        End If

    End Sub

    ' NEW: used to create the absolute url for the icon for sites
    Public ReadOnly Property IconUrl() As String
        Get
            If (Not (SiteItem Is Nothing)) Then
                Try
                    Dim iconPath As String = SiteItem.Value("IconUrl")
                    If (PortalFile.ResourceUrl.IsResourceUrl(iconPath)) Then
                        Dim navurl As New PortalFile.ResourceUrl(PaneContext.Site.SiteInfo, iconPath, Nothing)
                        iconPath = navurl.ExternalUrl(PaneContext, IPortalSite.Format.Content, False)
                    End If
                    If (iconPath = "") Then iconPath = "favicon.ico"
                    Return New System.Uri(MyBase.Request.Url, iconPath).ToString
                Catch
                End Try
            End If
            Return Nothing
        End Get
    End Property

    ' Page is determined by the Page selector (this way the whole Navigation control can be put in the frame like a combo box)
    Property PageName() As String
        Get
            ' The page name lives in the page selector, so it is serialized with the other
            ' selectors and carried across postbacks and URLs.
            Return Selectors(PAGE_SELECTOR_NAME).Value
        End Get
        Set(ByVal Value As String)
            ' Writes only when the value differs from the current one.
            If (Selectors(PAGE_SELECTOR_NAME).Value <> Value) Then Selectors(PAGE_SELECTOR_NAME).Value = Value
        End Set
    End Property

    ' PAGE TITLE
    Protected m_pageItem As IPortalItem
    ReadOnly Property PageTitle() As String
        Get
            ' Reads the item LoadPage last resolved, not the selector value.
            If (Not (m_pageItem Is Nothing)) Then
                Return m_pageItem.Title
            Else
                Return "[No Page]"
            End If
        End Get
    End Property

    ' PAGE LIST
    ReadOnly Property Pages() As IList Implements IPortalSite.Pages
        Get
            Dim pageitem As IPortalItem
            Dim pagelist As New ArrayList()
            ' Only active children with no subtype or with the page subtype count as pages.
            ' AddButton_Click gives new pages that subtype explicitly.
            For Each pageitem In SiteItem.Children(PortalItemState.Active)
                Dim subtype As String = PortalItemHelper.GetSubType(pageitem)
                If (subtype = "" Or subtype = PAGE_SELECTOR_NAME) Then
                    pagelist.Add(pageitem)
                End If
            Next
            Return pagelist
        End Get
    End Property

    ' INSTANCE CACHE (including view state)
    ReadOnly Property InstanceCache() As Hashtable Implements IPortalSite.InstanceCache
        Get
            Return m_instanceCache
        End Get
    End Property

    ' SITE TITLE
    ReadOnly Property SiteTitle() As String
        Get
            ' Falls back to "[Untitled]" when the site item has no Title; OnPreRender uses this as
            ' the HTML head title.
            Return SiteItem.Value("Title", "[Untitled]")
        End Get
    End Property


    ' SITE STYLE SHEET
    ReadOnly Property SiteStyleSheet() As String
        Get
            ' Same resolution as IconUrl, except that an empty value yields Nothing instead of a
            ' default file. Exceptions also yield Nothing.
            Try
                Dim stylesheetname As String = SiteItem.Value("StyleSheet", "")
                If (stylesheetname <> "") Then
                    If (PortalFile.ResourceUrl.IsResourceUrl(stylesheetname)) Then
                        Dim navurl As New PortalFile.ResourceUrl(PaneContext.Site.SiteInfo, stylesheetname, Nothing)
                        stylesheetname = navurl.ExternalUrl(PaneContext, IPortalSite.Format.Content, False)
                    End If
                    Return New System.Uri(MyBase.Request.Url, stylesheetname).ToString
                End If
            Catch
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' If the pagename is a fully qualified page name, it changes the page name
    ''' reference to just the page name bit and sets sitename to the corresponding
    ''' site.
    ''' </summary>
    ''' <param name="qualifiedPage">fully qualified pagename as input, just pagename as output</param>
    ''' <param name="sitename">sitename as output - unchanged if no site specified in qualified name</param>
    Public Sub ResolveQualifiedPageName(ByRef qualifiedPage As String, ByRef sitename As String)
        ' Splits at the last dot, so "Admin.Errors.Start" gives site "Admin.Errors" and page
        ' "Start". A name without a dot, or Nothing, leaves both arguments as they were.
        If (Not qualifiedPage Is Nothing AndAlso qualifiedPage.Contains(".")) Then
            Dim idx As Integer = qualifiedPage.LastIndexOf("."c)
            sitename = qualifiedPage.Substring(0, idx)
            qualifiedPage = qualifiedPage.Substring(idx + 1)
        End If
    End Sub

    ''' <summary>
    ''' public function that selects a new page defined by pagename + sitename
    ''' 
    ''' if the site is different, the site will be switched and the page loaded within the new site.
    ''' if the page is different, the page will be loaded within the current site.
    ''' </summary>
    ''' <param name="targetPage"><c>targetPage</c> is a string that can be a fully qualified page 'x.y' or just 'y' of a page in this site. </param>
    ''' <param name="sitename"><c>sitename</c> is either "" to change only the page or the name of a site.  It can also be a qualified name 'x.y' but it's normally hidden in the pagename.</param>
    Public Overloads Function ChangePage(ByVal targetPage As String, Optional ByVal sitename As String = Nothing, Optional ByVal options As PortalNavigateOptions = PortalNavigateOptions.Normal) As Boolean Implements IPortalSite.ChangePage

        ' Three outcomes: HardReload redirects the browser; a site name switches site and rebuilds
        ' the frame; a bare page name reloads only the page inside the existing frame. The result
        ' is False only when neither name is given or a site switch does not complete.
        Dim changedsuccess As Boolean = False

        ResolveQualifiedPageName(targetPage, sitename)

        If ((options And PortalNavigateOptions.HardReload) = PortalNavigateOptions.HardReload) Then

            ' The Site and Page query keys are read on the next request by
            ' LoadSelectors(UrlParams), which lowercases them to "site" and "page".
            ' Response.Redirect with a single argument ends the response.
            Response.Redirect("PortalSite.aspx?Site=" & sitename & "&Page=" & targetPage)
            changedsuccess = True

        ElseIf (sitename <> "") Then

            ' SetSite clears PageItemName and SiteItem, and InitSite finds the new root. LoadPage
            ' then rebuilds the frame because the old frame belongs to the previous site.
            If (SetSite(sitename) AndAlso InitSite()) Then
                LoadPage(SiteItems, targetPage, IPortalSite.Format.Normal, True)
                changedsuccess = True
            End If

        ElseIf (targetPage <> "") Then

            ' from one page to another (possibly with selector change)

            LoadPage(SiteItems, targetPage, IPortalSite.Format.Normal, False)
            changedsuccess = True

        End If
        Return changedsuccess
    End Function
    ' once the page is loaded, the new frame shows it again (a frame alone has an empty page container)
    Public Sub ReloadPageNow() Implements IPortalSite.ReloadPageNow
        ' Without a current page only the frame is rebuilt; otherwise LoadPage rebuilds frame and
        ' page using the stored name and format.
        If (m_pageItem Is Nothing) Then LoadPageFrame(True) Else LoadPage(SiteItems, PageItemName, PageFormat, True)
    End Sub
    Public Sub ReloadPage() Implements IPortalSite.ReloadPage
        ' Reloads immediately, the same as ReloadPageNow.
        ReloadPageNow()
    End Sub

    ''' <summary>
    ''' ReportFailure
    ''' 1. sets the failure selectors
    ''' 2. logs immediately
    ''' 3. informUser is provided - so that it can be selectively turned off and user control of the navigation
    '''    can be relinquished
    ''' </summary>
    Public Sub ReportFailure(ByVal failureTask As String, Optional ByVal ex As Exception = Nothing, Optional ByVal informUser As Boolean = True) Implements IPortalSite.ReportFailure

        ' SET THE SELECTORS: FailureMessage, FailureExMessage, FailureExSource

        Selectors("FailureMessage").Value = failureTask

        ' Walks the exception and its inner exceptions outermost first, adding one
        ' <dt>source</dt><dd>message</dd> pair per level. FailureExStack is overwritten at each
        ' level, so it ends up holding the innermost stack trace, while FailureExSource takes the
        ' outermost source.
        If Not (ex Is Nothing) Then
            Dim innerEx As Exception = ex
            Dim traceMessages As New System.Text.StringBuilder
            traceMessages.Append("<dl>")
            While Not (innerEx Is Nothing)
                traceMessages.AppendFormat("<dt>{0}</dt><dd>{1}</dd>", innerEx.Source, innerEx.Message)
                Selectors("FailureExStack").Value = innerEx.StackTrace
                innerEx = innerEx.InnerException
            End While
            traceMessages.Append("</dl>")

            Selectors("FailureExMessage").Value = traceMessages.ToString
            Selectors("FailureExSource").Value = ex.Source

        End If

        ' LOG THE ERROR AS (AN IMMEDIATE) EVENT
        PortalTrace.Current.Trace(PortalTrace.TraceTypeError, failureTask, ex)

        ' actually fire a javascript alert - which comes online a second after the user clicks
        ' the button which caused the function
        If (informUser) Then
            ' added this so that errors immediately cause a portal error page - immediately (it is an error page after all)
            If (TypeOf ex Is PortalFatalErrorException) Then
                ' Fatal portal errors replace the page with the error page instead of an alert.
                ' EnsureChildControls makes sure the placeholders exist before DisplayErrorPage
                ' loads into them.
                Dim portalerror As PortalFatalErrorException = ex
                EnsureChildControls()
                DisplayErrorPage(portalerror.FatalError, portalerror.SiteName)
            Else
                ' The script key is failureTask, and ClientScript keeps only the first script for
                ' a given type and key, so repeated failures of the same task in one request show
                ' a single alert.
                Page.ClientScript.RegisterStartupScript(Me.GetType, failureTask, _
                    "window.alert('" & PortalHelper.EscapeJSLiteral(failureTask & If(ex Is Nothing, "", vbCr & vbCr & ex.Message)) & "');", True)
            End If
        End If

    End Sub

    ' -------------------------------------------------------
    ' Toolkit
    ' -------------------------------------------------------


    Public Sub ChangeAdminPage(ByVal tabName As String, Optional ByVal item As IPortalItem = Nothing) Implements IPortalSite.ChangeAdminPage
        ' An absent item stores -1, which AdminItem treats as "none" and for which SetAdminItemID
        ' hides the admin pane. The last-tab selector changes only when a tab name is given.
        If (item Is Nothing) Then
            m_adminItemSelector.Value = -1
        Else
            m_adminItemSelector.Value = item.ItemID
        End If
        If Not (tabName Is Nothing OrElse tabName = "") Then Selectors(ADMIN_LASTTAB_SELECTOR).Value = tabName
    End Sub

    ' called by inheritable code (for now) - in general should be called from a CONNECTOR that can be dynamically defined
    Public Sub LaunchBrowser(ByVal url As String, ByVal target As String, ByVal dataType As IPortalSite.Format) Implements IPortalSite.LaunchBrowser
        ' Download queues a location change to run on load. Content or Normal with no target
        ' redirects on the server at once, and with a target queues window.open. Other formats do
        ' nothing. Backslashes are doubled so they survive inside the JavaScript string literal.
        Select Case dataType
            Case IPortalSite.Format.Download
                OnLoadCommands &= "window.location = '" & url.Replace("\", "\\") & "';" & vbCrLf
            Case IPortalSite.Format.Content, IPortalSite.Format.Normal
                If (target = "") Then
                    Response.Redirect(url)

                Else
                    OnLoadCommands &= "window.open('" & url.Replace("\", "\\") & "','" & target & "');" & vbCrLf
                End If
        End Select

    End Sub

    ' called by inheritable code (for now) - in general should be called from a CONNECTOR that can be dynamically defined
    Public Sub LaunchPopup(ByVal url As String, ByVal target As String, ByVal width As Integer, ByVal height As Integer, ByVal hasTitle As Boolean, ByVal resizable As Boolean, ByVal scrollable As Boolean, ByVal options As String) Implements IPortalSite.LaunchPopup

        ' An empty target opens a new window.
        If (target = "") Then target = "_blank"

        Dim attributes As New System.Collections.Specialized.NameValueCollection
        Dim attr As Integer
        Dim optionspair As String
        Dim optionspairarray As String()
        Dim popupattributes As System.Text.StringBuilder

        ' These defaults give a window with no browser chrome. Set replaces an existing key in
        ' place, so options passed by the caller override a default without changing its position.
        attributes.Set("resizable", IIf(resizable, "1", "0"))
        attributes.Set("scrollbars", IIf(scrollable, "1", "0"))
        attributes.Set("width", width.ToString)
        attributes.Set("height", height.ToString)
        attributes.Set("location", "0")
        attributes.Set("directories", "0")
        attributes.Set("menubar", "0")
        attributes.Set("status", "0")
        attributes.Set("toolbar", "0")

        ' Pairs must have exactly one "="; others are ignored. For "width=800,foo=1", width
        ' becomes 800 and foo=1 is added at the end.
        For Each optionspair In options.Split(","c)
            optionspairarray = optionspair.Split("="c)
            If (optionspairarray.Length = 2) Then attributes.Set(optionspairarray(0), optionspairarray(1))
        Next

        popupattributes = New System.Text.StringBuilder
        ' Produces the window.open feature string in collection order, e.g.
        ' "resizable=1,scrollbars=0,width=800,...".
        For attr = 0 To attributes.Count - 1
            If (popupattributes.Length > 0) Then popupattributes.Append(","c)
            popupattributes.Append(attributes.Keys(attr))
            popupattributes.Append("="c)
            popupattributes.Append(attributes.Item(attr))
        Next

        OnLoadCommands &= "window.open('" & url.Replace("\", "\\") & "','" & target & "','" & popupattributes.ToString & "');" & vbCrLf

    End Sub

    ' called from inheritables (e.g. PortalFunctionalUnitPage) to add popup on page - extremely dynamic
    Public Sub AddPopup(ByVal ctrl As Control) Implements IPortalSite.AddPopup
        ' Hands the control to the popup placeholder, which owns where it is placed on the page.
        Me.PopupPlaceholder.AddPopup(ctrl)
    End Sub

    ' FRAMES DEFINITION

    ' CONTROLS
    ' Controls are instantly accessible via WithEvent and are never actually Nothing

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        ' create a new site style instance per page request
        m_siteStyles = PortalStyles.GetCopyOfGlobalStyles()
        m_siteStyles.ResetUsage()
        AddHandler Head.PreRender, AddressOf m_siteStyles.Head_OnPreRender


    End Sub

    ''' <summary>
    ''' Does nothing until a site item exists. Otherwise it builds the frame pane once per request,
    ''' or again when reload is True, from the site item.
    ''' </summary>
    Public Sub LoadPageFrame(ByVal reload As Boolean)

        If (SiteItem Is Nothing) Then

            Return
        End If

        If (pageFramePane Is Nothing OrElse reload) Then


            ' A site item with no parent gets Standard.PortalSite as its parent, and the item and
            ' its children are saved, so this change is stored permanently.
            If (SiteItem.InheritsFromName = "") Then
                SiteItem.InheritsFromName = "Standard.PortalSite"
                PortalItemHelper.ConnectInheritance(SiteItem, Inheritance.ConnectAll)
                PortalItemHelper.SaveRecursive(SiteItem)
            End If

            If (reload) Then
                ' Clearing view state on a rebuild stops state saved for the old control tree from
                ' being applied to the new one.
                Me.ViewState.Clear()
            End If
            pageFramePane = New PortalPane(Me, New PortalData.DataContext(PaneContext, SiteItem, Nothing, Nothing), ISubLayoutPane.ShowModeTypes.SHOW_DETAIL, PortalFieldTypes.All)
            ' The old controls are disposed before the new pane is added, so only one frame exists
            ' under the placeholder.
            PortalHelper.DisposeOfControls(Me.PageFramePlaceHolder)
            PageFramePlaceHolder.Controls.Add(pageFramePane)

            ' Recorded so LoadPanes can tell later whether the frame pane has replaced its sub
            ' pane.
            PageFrameCtrl = pageFramePane.SubPane
            If (TypeOf PageFrameCtrl Is IPortalFrame) Then
                pageFrame = PageFrameCtrl
                pageTabContainer = pageFrame.SiteTabContainer
            End If

            'only update..
            PortalPane.Update(pageFramePane)

        End If
    End Sub
    Public Sub LoadPanes()
        ' a frame rebuilt since (its item changed) has no page yet: the page is loaded into it again
        If (Not (pageFramePane Is Nothing) AndAlso Not (pageFramePane.SubPane Is PageFrameCtrl)) Then
            ReloadPageNow()
            Return
        End If
        If (Not (m_pageItem Is Nothing)) Then
            If (Not (pageFrame Is Nothing)) Then
                If (Not (pageFrame.SitePageContainer Is Nothing)) Then


                    ' The page pane's parent is the frame's sub pane, and its context is derived
                    ' from the site context with the page item.
                    Dim pagePane As New PortalPane(pageFramePane.SubPane, New PortalData.DataContext(PaneContext, m_pageItem, Nothing, Nothing), ISubLayoutPane.ShowModeTypes.SHOW_DETAIL, PortalFieldTypes.All)
                    ' The ID is built from the item ID (item 42 gives "p42"), so the same page
                    ' gets the same control ID on every postback and its view state and events
                    ' line up.
                    pagePane.ID = "p" & m_pageItem.ItemID
                    ' Replaces any previous page in the frame's page container.
                    PortalHelper.DisposeOfControls(pageFrame.SitePageContainer)
                    pageFrame.SitePageContainer.Controls.Add(pagePane)
                End If
            End If
        End If
    End Sub
    Private Sub SendAdminFrameSet()
        Response.Write( _
                "")
        ' Ends the response right after the write, so no page rendering follows.
        Response.End()
    End Sub

    ''' <summary>
    ''' Set only by LoadPage in formats that need no full page; Render then writes just this pane.
    ''' </summary>
    Protected m_renderSpecificControl As PortalPane = Nothing

    ''' <summary>
    ''' An empty Culture selector means the invariant culture. A valid name is normalized back into
    ''' the selector (for example "en-us" becomes "en-US"); an invalid name makes CultureInfo throw,
    ''' and the selector is reset to the culture actually used. The Finally block always sets the
    ''' thread's UI culture, not its formatting culture.
    ''' </summary>
    Protected Sub SetCulture()
        Dim selectedCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        ' Binding the WithEvents field here attaches CultureSeletor_Changed to the selector object
        ' currently in the list.
        m_cultureSelector = Selectors("Culture")
        Dim selcult As String = m_cultureSelector.Value
        Try
            If (selcult <> "") Then
                selectedCulture = New System.Globalization.CultureInfo(selcult)
            End If
            If (selectedCulture.Name <> selcult) Then
                Selectors("Culture").Value = selectedCulture.Name
            End If
        Catch
            Selectors("Culture").Value = selectedCulture.Name
        Finally
            System.Threading.Thread.CurrentThread.CurrentUICulture = selectedCulture
        End Try
    End Sub

    Protected Function SetSite(ByVal siteName As String) As Boolean
        ' A non-empty name replaces the current site and clears the page name, so the site's start
        ' page is chosen unless a page is assigned afterwards.
        If (Not (siteName Is Nothing) AndAlso siteName <> "") Then
            Me.Name = siteName
            PageItemName = Nothing
        End If
        ' With no name, the Default domain's default site is used if one is configured; otherwise
        ' the configuration section's default site.
        If (Me.Name = "") Then

            Dim defaultdomain As PortalSites.DomainInfo = PortalSites.Sites.Domains("Default")
            If Not (defaultdomain Is Nothing) AndAlso (defaultdomain.DefaultSiteName <> "") Then
                Dim defaultsiteinfo As PortalSites.SiteInfo = defaultdomain.Sites(defaultdomain.DefaultSiteName)
                If Not (defaultsiteinfo Is Nothing) Then
                    Me.Name = defaultsiteinfo.QualifiedName
                End If
            Else
                ' this is in effect the identification that PortalSite has of which configuration section site it is based
                Me.Name = CybetecConfigSection.Current(HttpContext.Current).DefaultSite

            End If

        End If

        PortalPane.SetSite(Me.Name, Me)

        ' An unknown site throws SiteNotFound, which OnLoad catches and turns into the error page.
        m_siteinfo = PortalSites.Sites(Me.Name)
        If (m_siteinfo Is Nothing) Then
            Throw New PortalFatalErrorException(PortalSiteBase.FatalError.SiteNotFound, Me.Name)
        End If
        ' Clearing both makes SiteItems reload for the new site and leaves InitSite to find its
        ' root item.
        m_items = Nothing
        SiteItem = Nothing

        ' Either succeeds or throws, so callers testing the result always continue.
        Return True
    End Function

    Protected Function InitSite() As Boolean
        ' Points the selector repository at the current site, since SelectorsItem may have been
        ' created before any site was known.
        SelectorsItem.Repository.SiteInfo = m_siteinfo
        If (SiteItems Is Nothing) Then
            Throw New PortalFatalErrorException(PortalSiteBase.FatalError.SiteItemsNotFound, Me.Name)
        End If
        ' A repository with exactly one active top item uses it as the root; otherwise the root is
        ' looked up by the site's name. A missing repository or root throws a fatal error for the
        ' error page.
        If (Not (SiteItems.Collection Is Nothing) AndAlso SiteItems.Collection.Children(PortalItemState.Active).Count = 1) Then
            SiteItem = SiteItems.Collection.Children(PortalItemState.Active)(0)
        Else
            SiteItem = SiteItems(m_siteinfo.Name)
        End If

        If (SiteItem Is Nothing) Then
            Throw New PortalFatalErrorException(PortalSiteBase.FatalError.SiteRootNotFound, Me.Name)
        End If

        ' Keeps the site selector equal to Name, writing only when it differs, so built URLs carry
        ' the current site.
        If (Selectors(SITE_SELECTOR_NAME).Value <> Me.Name) Then Selectors(SITE_SELECTOR_NAME).Value = Me.Name

        Return True
    End Function

    ''' <summary>
    ''' Creates the admin pane once and adds it to the admin update panel, then shows it only when
    ''' the selected ID resolves to an item.
    ''' </summary>
    Private Sub SetAdminItemID(ByVal itemID As Object)
        Dim foundItem As IPortalItem
        foundItem = FindAdminItem(PaneContext, itemID)
        If Not (PageAdminPlaceHolder Is Nothing) Then
            If (m_adminSitePane Is Nothing) Then
                m_adminSitePane = New PortalAdminSitePane()
                m_adminSitePane.InvokingSite = Me
                m_adminSitePane.InvokingSessionContext = Me
                m_adminSitePane.InvokingPaneContext = PaneContext
                ' A fixed ID keeps the client ID stable for scripts.
                m_adminSitePane.ID = "Admin"                                        ' needed to create static id for javascript
                PageAdminPlaceHolder.ContentTemplateContainer.Controls.Add(m_adminSitePane)
            End If
            If Not (foundItem Is Nothing) Then
                m_adminSitePane.Visible = True
            Else
                m_adminSitePane.Visible = False
            End If
        End If
    End Sub

    Private Sub AdminSelector_Change(ByVal sender As Object, ByVal args As IPortalSelectable.SelectorChangedEventArgs) Handles m_adminItemSelector.SelectorChanged
        ' Runs when the admin item selector changes during the request.
        SetAdminItemID(args.Value)
        ' be sure to update control - AJAX support
        PageAdminPlaceHolder.Update()
    End Sub

    Private Sub AdminItemID_ServerChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles AdminItemID.ServerChange
        ' The hidden field is filled by the _refreshPortalAdmin script before it posts back.
        ' Because OnPreRender clears the field every request, picking the same item again still
        ' counts as a change.
        Me.m_adminItemSelector.Value = CInt(AdminItemID.Value)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' we cannot foresee if we report a failure in the load method
        Try

            ' unregular trace message
            Dim requestTrace As PortalTrace.TraceItem = PortalTrace.Current.TraceBegin(PortalTrace.TraceTypeMarker, "Request", "", Request.Url.ToString, Nothing)
            ' The inner Try guarantees the request trace entry is closed by the Finally block on
            ' every path, including the early Returns below.
            Try

                ' Responses may be cached only by the browser, since pages depend on the user's
                ' selectors.
                Response.Cache.SetCacheability(HttpCacheability.Private)
                SetCulture()

                ' A first load decides site, page and format from the request; a postback restores
                ' them from view state in the Else branch.
                If (Not IsPostBack) Then

                    ' -----------------------------------------------------------------
                    ' LOAD INITIAL
                    ' -----------------------------------------------------------------

                    ' there is no history on the first load to go back to..

                    Dim pathinfo As String() = Request.PathInfo.Split("/"c)

                    ' a very odd command to see credits
                    If (pathinfo.Length >= 2 AndAlso pathinfo(1) = "aftercube") Then
                        ' Both the path form "/aftercube" and the "aftercube=1" parameter end the
                        ' request here with the credits page.
                        Credits()
                        Return
                    ElseIf (Request.Params("aftercube") = "1") Then
                        Credits()
                        Return
                    End If

                    If (pathinfo.Length >= 2 AndAlso pathinfo(1) = "aftercubei") Then
                        ' The image for that page is served the same way, through a path segment
                        ' or a parameter.
                        CreditsImage()
                        Return
                    ElseIf (Request.Params("aftercubei") = "1") Then
                        CreditsImage()
                        Return
                    End If

                    ' if it is an FCK connector call - then forget about pages or ...
                    If (pathinfo.Length > 2 AndAlso pathinfo(2) = PortalSite.FCKFilePath) Then

                        ' selects the site (pathinfo(1)), bypassing the initialization of the default page and items
                        If (Not SetSite(pathinfo(1))) Then Return
                        ' PathInfo starts with "/", so segment 0 is empty, segment 1 is the site
                        ' and segment 2 is the connector marker. The user is authenticated against
                        ' the chosen site before any file is touched.
                        PortalUser.Authenticate(PaneContext)

                        LoadSelectors(SelectorSource.Params)

                        ' FileArea picks one of the site's areas and CurrentFolder the folder
                        ' inside it; each command below works on that folder.
                        Dim fcktargetarea As PortalFile.Area = m_siteinfo.AvailableAreas(Request.Params("FileArea"))
                        Dim fckrootfolder As New PortalFile.ResourceUrl(m_siteinfo, fcktargetarea, Request.Params("CurrentFolder"), "")

                        ' Headers and buffered output are cleared so the connector reply contains
                        ' nothing from the page.
                        Response.ClearHeaders()
                        Response.Clear()
                        Response.CacheControl = "no-cache"

                        Select Case Request.Params("Command")
                            Case "GetFolders"

                                PageFormat = IPortalSite.Format.FCKConnectorFolders
                                PortalFile.SendFileData(Me, fckrootfolder, PaneContext, PageFormat)
                            Case "GetFoldersAndFiles"

                                PageFormat = IPortalSite.Format.FCKConnectorFiles
                                PortalFile.SendFileData(Me, fckrootfolder, PaneContext, PageFormat)
                            Case "CreateFolder"
                                PortalFile.CreateFolder(fckrootfolder, Request.Params("NewFolderName"), PaneContext)
                            Case "FileUpload"
                                ' content is stored under the UploadFile parameter
                                PortalFile.FCKUpload(fckrootfolder, PaneContext)
                            ' An unrecognised command is answered with status 401 and the response
                            ' is ended.
                            Case Else
                                Response.StatusCode = 401
                                Response.StatusDescription = "Unknown FCK Command"
                                Response.End()
                        End Select
                        Return

                    Else
                        ' regular content types

                        ' not always an image -- could be a file -- called through the NavigateCtrl.. very much a single page oriented view
                        If (Request.Params("format") <> "") Then
                            Try
                                ' An unknown or mis-cased format value is ignored and the current
                                ' format stays, which is Normal on a first load.
                                PageFormat = System.Enum.Parse(GetType(IPortalSite.Format), Request.Params("format"))
                            Catch ex As Exception
                            End Try
                        End If

                        ' The sitemap is rendered into a string, sent as text/xml with a one-hour
                        ' expiry, and the response is ended before any page is built.
                        If (PageFormat = IPortalSite.Format.GoogleSiteMap) Then
                            Response.ClearHeaders()
                            Response.Clear()
                            Response.ContentType = "text/xml"
                            Response.Cache.SetExpires(DateTime.Now.AddHours(1))
                            Dim siteMapText As New StringWriter()
                            Dim writer As New HtmlTextWriter(siteMapText)
                            PortalPageServices.RenderGoogleSiteMap(writer, Me.PaneContext)
                            Response.Write(siteMapText.ToString)
                            Response.End()
                            Return
                        Else
                            ' A path such as "/Main/..." names the site in its first segment; with
                            ' no path the site comes from the Site request parameter.
                            If (pathinfo.Length > 1 AndAlso pathinfo(1) <> "") Then
                                If Not (SetSite(pathinfo(1))) Then Return
                                PortalUser.Authenticate(PaneContext)
                                    Dim area As PortalFile.Area = Nothing
                                    ' A second segment naming an available area makes this a file
                                    ' request; any other second segment is treated as a page name
                                    ' below.
                                    If (pathinfo.Length > 2 AndAlso pathinfo(2) <> "") Then area = m_siteinfo.AvailableAreas(pathinfo(2))
                                    If Not (area Is Nothing) Then

                                        ' selects the site (pathinfo(1)), bypassing the initialization of the default page and items
                                        LoadSelectors(SelectorSource.Params)
                                        Dim pathStr As String = ""
                                        Dim filename As String = ""
                                        ' For "/Main/Files/docs/sub/a.pdf" the segments are "",
                                        ' "Main", "Files", "docs", "sub", "a.pdf" (length 6). The
                                        ' middle segments "docs/sub" become the path and "a.pdf"
                                        ' the filename. With length 4 there is only a filename,
                                        ' and with length 3 the area root is sent.
                                        If (pathinfo.Length > 4) Then

                                            Dim pathsegment As String()
                                            ' ReDim takes an upper bound, so Length - 5 gives
                                            ' Length - 4 slots, exactly the segments between the
                                            ' area and the filename.
                                            ReDim pathsegment(pathinfo.Length - 5)
                                            Array.Copy(pathinfo, 3, pathsegment, 0, pathinfo.Length - 4)
                                            pathStr = Join(pathsegment, "/")
                                        End If
                                        If (pathinfo.Length > 3) Then

                                            filename = pathinfo(pathinfo.Length - 1)
                                        End If

                                        Dim filenav As New PortalFile.ResourceUrl(m_siteinfo, area, pathStr, filename)

                                        ' The file goes out in the requested format, and the
                                        ' request ends without building a page.
                                        PortalFile.SendFileData(Me, filenav, PaneContext, PageFormat)
                                        Return

                                    Else

                                        ' Selectors load in three steps, each able to override the
                                        ' last: the user's stored selectors, then posted or
                                        ' view-state selectors, then query parameters. Any step
                                        ' may set the site or page to go to.
                                        Dim redirSite As String = vbNullString
                                        Dim redirPage As String = vbNullString

                                        ' reads in the selectors of the login (includes the defaults.. AND THEREFORE SITE_SELECTOR_NAME)
                                        LoadSelectors(SelectorSource.Login, redirSite, redirPage)
                                        ' this just parses the params and sets them in - setting all default selectors to their new correct values
                                        '               redirSite                       (requested site)
                                        '               redirPage                       (requested page)
                                        LoadSelectors(SelectorSource.Params, redirSite, redirPage)
                                        ' this just parses the params and sets them in - setting all default selectors to their new correct values
                                        '               redirSite                       (requested site)
                                        '               redirPage                       (requested page)
                                        LoadSelectors(SelectorSource.UrlParams, redirSite, redirPage)

                                        ' the page is requested in the path
                                        If (pathinfo.Length > 2 AndAlso pathinfo(2) <> "") Then redirPage = pathinfo(2)

                                        ' the pagename could be qualified (with sitename) - if this is the case we get it out before assuming a new site request
                                        ResolveQualifiedPageName(redirPage, redirSite)

                                        ' this allows us to do a full QUALIFIED page path 
                                        ' /SiteName/Pagename/
                                        If (redirSite IsNot Nothing AndAlso redirSite <> "") Then
                                            ' SetSite clears PageItemName, so the page name is
                                            ' assigned only after the site switch. A path page
                                            ' like "Help.About" switches to site "Help" with page
                                            ' "About".
                                            SetSite(redirSite)
                                        End If

                                        If (redirPage IsNot Nothing AndAlso redirPage <> "") Then
                                            PageItemName = redirPage
                                        End If
                                        ' Records which site and page this request entered on.
                                        PortalTrace.Current.Trace(PortalTrace.TraceTypeInfo, "Entry", PAGE_SELECTOR_NAME, redirSite & "." & redirPage, Nothing)

                                    End If
                            Else
                                ' standard page format requested

                                Dim redirSite As String = vbNullString
                                Dim redirPage As String = vbNullString
                                ' The Site parameter may come from the query, form or cookies.
                                ' When it is absent, SetSite falls back to the default site.
                                If (Not SetSite(Request.Params(SITE_SELECTOR_NAME))) Then Return
                                PortalUser.Authenticate(PaneContext)

                                ' then finally get the state and start item
                                ' This is the only way to get the DEFAULT STATES for TabContainers (for example)                
                                ' reads in the selectors of the login (includes the defaults.. AND THEREFORE SITE_SELECTOR_NAME)
                                LoadSelectors(SelectorSource.Login, redirSite, redirPage)
                                ' this just parses the params and sets them in - setting all default selectors to their new correct values
                                '               redirSite                       (requested site)
                                '               redirPage                       (requested page)
                                LoadSelectors(SelectorSource.Params, redirSite, redirPage)
                                ' this just parses the params and sets them in - setting all default selectors to their new correct values
                                '               redirSite                       (requested site)
                                '               redirPage                       (requested page)
                                LoadSelectors(SelectorSource.UrlParams, redirSite, redirPage)

                                ' look for a fully qualified pagename 'x.y.z' in redirPage
                                ResolveQualifiedPageName(redirPage, redirSite)

                                ' A qualified page name such as "Shop.Cart" has by now moved
                                ' "Shop" into redirSite, so the site switch happens before the
                                ' page is set.
                                If (redirSite IsNot Nothing AndAlso redirSite <> "") Then
                                    SetSite(redirSite)
                                End If

                                If (redirPage IsNot Nothing AndAlso redirPage <> "") Then
                                    PageItemName = redirPage
                                End If
                                PortalTrace.Current.Trace(PortalTrace.TraceTypeInfo, "Entry", PAGE_SELECTOR_NAME, redirSite & "." & redirPage, Nothing)

                            End If

                            ' Runs after any site switch so the root item and site selector match
                            ' the final site.
                            If Not (InitSite()) Then Return
                        End If
                    End If
                Else

                    ' -----------------------------------------------------------------
                    ' RELOADING AFTER POSTBACK
                    ' -----------------------------------------------------------------
                    LoadSelectors(SelectorSource.Params)

                    ' Name came back from view state, so the site info is looked up again by that
                    ' name, after the selectors were restored from view state.
                    m_siteinfo = PortalSites.Sites(Me.Name)

                    ' Finds the root item again, which also rebuilds the pane context through
                    ' SiteItem.
                    If Not (InitSite()) Then Return

                    ' this sets the identification of the PortalSiteBase class
                    PortalUser.Authenticate(PaneContext)

                    ' without site info, the site item will not be reconstructed either
                    If (m_siteinfo Is Nothing) Then
                        Throw New PortalFatalErrorException(PortalSiteBase.FatalError.SiteNotFound, Me.Name)
                    End If

                End If

                ' The placeholders must exist before the admin pane and page panes are added to
                ' them.
                EnsureChildControls()

                ' Shows or hides the admin pane to match the selector restored for this request.
                SetAdminItemID(m_adminItemSelector.Value)

                ' Passes reloadSite True, so the frame is rebuilt on every request and the page is
                ' then placed in it.
                LoadPage(SiteItems, PageItemName, PageFormat, True)

            Finally
                ' Closes the trace entry even when a branch above returned early or threw.
                requestTrace.TraceEnd()
            End Try

            ' The dump popups are bound here only when visible; OnPreRender binds them if they are
            ' still empty.
            If (PagesList.Visible) Then PagesList.DataBind()
            If (SelectorsDump.Visible) Then SelectorsDump.DataBind()

        Catch ex As PortalFatalErrorException
            ' we are in trouble if we cannot create the error page controls !
            EnsureChildControls()
            ' Any fatal portal error raised during loading is shown through the error page instead
            ' of escaping the page.
            DisplayErrorPage(ex.FatalError, ex.SiteName)
        Finally
        End Try
    End Sub

    ' -------------------------------------------------------
    ' Portal Structure
    ' -------------------------------------------------------

    ' the portal structure itself
    Protected PageAdminPlaceHolder As UpdatePanel
    ''' <summary>
    ''' These controls are declared in the page markup; LoadPage and OnPreRender set their context
    ''' and visibility.
    ''' </summary>
    Protected PagesList As PortalPagesDumpPopup
    Protected SelectorsDump As PortalSelectorDumpPopup

    Protected PageFramePlaceHolder As PlaceHolder

    Protected PopupPlaceholder As PopupContentsSite
    Protected ToolbarPrefix As PortalToolbarPrefix
    Protected ToolbarPostfix As PortalToolbarPostfix

    Protected Head As HtmlHead

    Protected Body As HtmlGenericControl

    '   = PageTitle (pictures.. ') page title != site title
    Private Title As HtmlGenericControl = New HtmlGenericControl

    ''' <summary>
    ''' Splits rendering into two calls: RenderBegin writes the opening tag and the children,
    ''' RenderEnd the closing tag, so a caller can write more content inside the element in between.
    ''' View state is off, so the element keeps no state across postbacks.
    ''' </summary>
    Private Class ExpandableGeneric
        Inherits HtmlGenericControl

        Public Sub New(ByVal tag As String)
            MyBase.New(tag)
            Me.EnableViewState = False
        End Sub
        Public Sub RenderBegin(ByVal writer As HtmlTextWriter)
            MyBase.RenderBeginTag(writer)
            MyBase.RenderChildren(writer)
        End Sub
        Public Sub RenderEnd(ByVal writer As HtmlTextWriter)
            MyBase.RenderEndTag(writer)
        End Sub
    End Class

    ' -------------------------------------------
    '  PACKAGED NAVIGATE CTRL
    ' -------------------------------------------
    Protected WithEvents AdminItemID As HtmlInputHidden
    Protected WithEvents PageForm As HtmlForm
    Protected WithEvents NavigateCtrl As PortalNavigateCtrl

    ' set visibility of admin toolbars
    Protected Overrides Sub RenderChildren(ByVal writer As HtmlTextWriter)
        ' Visibility is decided last at render time by AdminRequired, overriding the
        ' IsAdminable-based values set in OnPreRender.
        Me.PagesList.Visible = Me.AdminRequired
        Me.SelectorsDump.Visible = Me.AdminRequired
        Me.ToolbarPrefix.Visible = Me.AdminRequired
        Me.ToolbarPostfix.Visible = Me.AdminRequired
        MyBase.RenderChildren(writer)
    End Sub

    ' -------------------------------------------------------
    ' Portal Pages
    ' -------------------------------------------------------

    Public Sub LoadPage(ByVal items As IPortalItemRepository, ByVal itemName As String, ByVal format As IPortalSite.Format, ByVal reloadSite As Boolean)

        ' this is the item placed in the center of the page
        Dim outputrequired As Boolean = False
        ' Only Normal and PageOnly build the full frame-and-page layout. Every other format takes
        ' the Else branch, which builds just the page pane for Render to send on its own.
        Select Case format
            Case IPortalSite.Format.Normal
                outputrequired = True
            Case IPortalSite.Format.PageOnly
                outputrequired = True
        End Select

        ' Both dump popups are given the current pane context on every call, before the branches
        ' below.
        PagesList.PaneContext = PaneContext
        SelectorsDump.PaneContext = PaneContext

        If (outputrequired) Then

            ' A requested page that does not exist or is not accessible counts as no request, so
            ' the site's start item from PortalMenu is used instead.
            If (itemName <> "") Then
                m_pageItem = items(itemName)
                If (Not (m_pageItem Is Nothing)) Then
                    If Not (m_pageItem.IsAccessable) Then itemName = ""
                Else
                    itemName = ""
                End If
            End If
            If (itemName = "") Then
                m_pageItem = PortalMenu.FindStartItem(SiteItem)
                If (Not (m_pageItem Is Nothing)) Then itemName = m_pageItem.ItemName
            End If

            ' When even the start item is missing, the name is set to the Admin.FirstSteps NoPage
            ' or FirstPage page depending on whether the site can be administered. That name is
            ' not looked up here, so m_pageItem stays Nothing.
            If (Not (itemName Is Nothing) AndAlso itemName <> "") Then
                m_pageItem = items(itemName)
            Else
                If (Not SiteItem.IsAdminable) Then
                    itemName = "Admin.FirstSteps.NoPage"
                Else
                    itemName = "Admin.FirstSteps.FirstPage"
                End If
            End If

            ' Appending "" turns Nothing into an empty string before it goes into the page
            ' selector. PageItemName then copies the selector's value so view state matches it.
            PageName = itemName & ""

            PageItemName = PageName

            ' In PageOnly format the page item becomes the root, so the frame is built from the
            ' page itself and no site frame surrounds it.
            If (format = IPortalSite.Format.PageOnly) Then
                SiteItem = m_pageItem
            End If


            ' The frame is built first, then the tab container is pointed at the page name and its
            ' tabs are rebuilt, then the page pane is added.
            LoadPageFrame(reloadSite)
            If Not (pageTabContainer Is Nothing) Then
                pageTabContainer.CurrentTab = itemName
                pageTabContainer.BuildTabs()
            End If

            LoadPanes()


            ' Shows the page's Title in the frame, with a marker text when the item has none and
            ' "No pages" when there is no page item.
            If Not (pageFrame Is Nothing) Then
                If (m_pageItem Is Nothing) Then
                    pageFrame.PageName = "No pages"
                Else
                    pageFrame.PageName = m_pageItem.Value("Title", "!! Missing Title !!")
                End If
            End If


        Else
            ' Other formats serve a single page, as in the AJAX case. Request headers may name a
            ' progress selector to update before the pane is built.
            If (Not (itemName Is Nothing)) Then
                m_pageItem = items(itemName)
            End If

            ' this will only happen in the case of AJAX
            Dim progressSelectorName As String = Request.Headers("ProgressSelector")
            Dim progressSelectorValue As String = Request.Headers("ProgressValue")
            If (progressSelectorName <> "") Then
                Selectors(progressSelectorName).Value = progressSelectorValue
            End If

            ' The page pane gets no parent pane and goes straight into the frame placeholder.
            ' Recording it in m_renderSpecificControl makes Render send only this pane.
            If (Not (m_pageItem Is Nothing) AndAlso itemName <> "") Then
                Dim pageFramePane As New PortalPane(Nothing, New PortalData.DataContext(PaneContext, m_pageItem, Nothing, Nothing), ISubLayoutPane.ShowModeTypes.SHOW_DETAIL, PortalFieldTypes.All)
                pageFramePane.ID = "p" & m_pageItem.ItemID
                PortalHelper.DisposeOfControls(PageFramePlaceHolder)
                PageFramePlaceHolder.Controls.Add(pageFramePane)
                m_renderSpecificControl = pageFramePane
            End If
        End If
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)

        ' Base PreRender runs first; the page's own PreRender runs before the panes' PreRender.
        MyBase.OnPreRender(e)

        ' The form's action is reset on load so posts go back to the entry page even when the URL
        ' carried a path.
        OnLoadCommands &= "document.PageForm.action='PortalSite.aspx';" & vbCrLf

        Dim startupCommandsScript As New System.Text.StringBuilder
        startupCommandsScript.Append(vbCrLf)
        startupCommandsScript.AppendLine( _
            "<script language=""javascript""><!--")
        ' Writes the collected commands into a _onload function; _refreshPortalAdmin stores an
        ' item ID in the hidden field and triggers a postback, which reaches
        ' AdminItemID_ServerChange.
        startupCommandsScript.AppendLine( _
            "function _onload() { " & OnLoadCommands & "}")
        startupCommandsScript.AppendLine( _
            "function _refreshPortalAdmin( itemid ) { paj_getElementByID('" & AdminItemID.ClientID & "').value = itemid;")
        startupCommandsScript.AppendLine( _
            Me.ClientScript.GetPostBackEventReference(Me, Nothing) & "; }")
        ' The trace toolbar is set only when admin tools are shown, matching the current trace
        ' state.
        If (Me.AdminRequired) Then startupCommandsScript.AppendLine( _
            "toolbar.setGroupCommandState( 'trace', '" & IIf(PortalTrace.Current.Tracing, "trace", "notrace") & "', true );")
        startupCommandsScript.AppendLine( _
            "--></script>")
        ' A full page defines _onload here for window.onload to call. An asynchronous postback
        ' does not run window.onload, so the commands are also registered through ScriptManager to
        ' run when that response arrives.
        Me.ClientScript.RegisterStartupScript(Me.GetType(), "Init", startupCommandsScript.ToString)
        ' window.onload runs them after a whole page; an asynchronous postback's answer runs them itself
        If ScriptManager.GetCurrent(Me).IsInAsyncPostBack Then ScriptManager.RegisterStartupScript(Me, Me.GetType(), "OnLoad", OnLoadCommands, True)

        ' Head title is the site title, not the page title.
        Head.Title = SiteTitle

        ' The panes register their scripts in their own PreRender, which follows the page's.
        AddHandler Me.PreRenderComplete, Sub() Me.Scripts.Register(Me.Page)
        ' The standard and admin stylesheets are added on every request.
        Me.Styles.AddStyleSheetLink("Styles/Standard/Standard.css")
        Me.Styles.AddStyleSheetLink("Styles/Standard/Admin/Admin.css")

        ' ajax support
        Page.Form.Attributes.Item("action") = PortalSite.EntryPage

        ' Pages can be listed and selectors dumped only on sites that can be administered. The
        ' popups start hidden through CSS and are data-bound once if they have no controls yet.
        If Not (Me.SiteItem Is Nothing) Then
            Me.PagesList.Visible = Me.SiteItem.IsAdminable
            If (Me.PagesList.Visible) Then
                Me.PagesList.Style.Add("visibility", "hidden")
                If (Me.PagesList.Controls.Count = 0) Then Me.PagesList.DataBind()
            End If

            Me.SelectorsDump.Visible = Me.SiteItem.IsAdminable
            If (Me.SelectorsDump.Visible) Then
                Me.SelectorsDump.Style.Add("visibility", "hidden")
                If (Me.SelectorsDump.Controls.Count = 0) Then Me.SelectorsDump.DataBind()
            End If
        End If

        ' Clearing the field every request means a later postback with any item ID, even the same
        ' one, raises ServerChange.
        AdminItemID.Value = ""

    End Sub

    ''' <summary>
    ''' Overridden with an empty body, so calls to Validate on this page, including those from
    ''' postback controls that cause validation, do nothing.
    ''' </summary>
    Public Overrides Sub Validate()
    End Sub

    ' -------------------------------------------------------
    ' Portal Actions
    ' -------------------------------------------------------

    ' NOTE
    '   The Icon itself is THE ONLY item that does not require the action request to take
    '   the URL itself..since the state of what must be active (opened) is defined in the
    '   selectors from the current URL.
    Protected Overridable Sub NavigateCtrl_Navigate(ByVal sender As Object, ByVal e As PortalNavigateCtrl.NavigateEventArgs) Handles NavigateCtrl.Navigate
        ' do not worry about what the path of the item is .. but just handle the items' action.

        Dim method As String = e.Method.ToLower
        ' For "navigate" the path is a comma-separated ID chain, and the second-to-last ID is the
        ' page, so "3,17,42" loads item 17 without rebuilding the frame. Paths with fewer than two
        ' IDs are ignored.
        If (method = "navigate") Then

            Dim itemids As String() = e.Path.Split(","c)
            If (itemids.Length >= 2) Then
                Dim pageitem As IPortalItem = SiteItems.ItemByID(CInt(itemids(itemids.Length - 2)))
                If Not (pageitem Is Nothing) Then
                    LoadPage(SiteItems, pageitem.ItemName, IPortalSite.Format.Normal, False)
                End If
            End If
        ElseIf (method = "action") Then

            Dim actionSite As IPortalActionSite
            ' For "action", every action site registered for the path performs the named action.
            For Each actionSite In ActionSites.FindSites(e.Path)
                actionSite.PerformAction(e.Name)
            Next
        End If
    End Sub

    Protected Sub PagesListCtrl_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        ' A missing or non-numeric argument becomes 0; the item is looked up in the site item's
        ' repository before the command is dispatched.
        Dim itemid As Integer = PortalHelper.SafeCInt(e.CommandArgument, 0)
        Dim item As IPortalItem = SiteItem.Repository.ItemByID(itemid)

        Select Case e.CommandName
            Case "Select"
                ChangePage(item.ItemName)
            Case "Admin"
                ChangeAdminPage("", item)
            Case "Add"
                AddButton_Click(Nothing, Nothing)
        End Select
    End Sub

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' XML format hands the whole page to the XML renderer and writes nothing to writer here.
        If (PageFormat = IPortalSite.Format.XML) Then

            Dim xmlrenderer As New PortalXMLRenderer
            xmlrenderer.RenderToXML(Me)
        Else

            If Not (m_renderSpecificControl Is Nothing) Then

                ' The chosen pane is redirected to the real writer.
                m_renderSpecificControl.RedirectRenderTo(writer)

                ' upload progress value
                Const progressSelectorName As String = "ProgressSelector"
                Const progressValueParam As String = "ProgressValue"
                Dim progressSelector As String = Request.Headers(progressSelectorName)
                ' When the request names a progress selector, its current value goes back to the
                ' client in a ProgressValue header.
                If (progressSelector <> "") Then
                    Dim progressValue As Object = Selectors(progressSelector).Value
                    If Not (progressValue Is Nothing) AndAlso CStr(progressValue) <> "" Then
                        Response.AddHeader(progressValueParam, CStr(progressValue))
                    End If
                End If

                Dim sbcache As New System.Text.StringBuilder()
                Dim cacheText As New StringWriter(sbcache)
                Dim writerCache As New HtmlTextWriter(cacheText)
                ' The whole page is still rendered, but into a local StringBuilder that is closed
                ' and never written to the response.
                MyBase.Render(writerCache)
                writerCache.Close()

            Else

                ' PAGE BODY CLASS
                If (AdminRequired) Then
                    ' The body class tells the stylesheets whether admin tools are active.
                    Me.Body.Attributes("class") = "admin_active"
                Else
                    Me.Body.Attributes("class") = "admin_inactive"
                End If

                MyBase.Render(writer)

            End If


            ' Runs after either HTML render path, once output is written, and unhooks controls
            ' from their items.
            PortalHelper.DisconnectControlsFromItemsRecursive(Me)
        End If
    End Sub


    ' no buttons. we accomplish creation of 
    ' new page through the pagesList / popup
    Protected Sub AddButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The new child is named "NewPage", inherits Standard.PortalNewPage and gets the page
        ' subtype so Pages lists it. It is saved before the site switches to it, and its pane is
        ' highlighted when the new context can find it.
        Dim newpage As IPortalItem = SiteItem.CreateChildItem("NewPage")
        newpage.InheritsFromName = "Standard.PortalNewPage"
        PortalItemHelper.ConnectInheritance(newpage, Inheritance.ConnectAll)
        PortalItemHelper.SetSubType(newpage, PAGE_SELECTOR_NAME)
        PortalItemHelper.SaveRecursive(newpage)
        PaneContext.Site.ChangePage(newpage.ItemName)
        ' highlight the page ..
        Dim pageInstancePane As Control = New PortalData.DataContext(PaneContext, PaneContext.Item, Me).Panes(newpage.ItemName)
        If Not (pageInstancePane Is Nothing) Then PortalPane.GetPortalPane(pageInstancePane).Highlight()
    End Sub

    ''' <summary>
    ''' Overridden with an empty body, so the base handler that raises the page's Error event does
    ''' not run.
    ''' </summary>
    Protected Overrides Sub OnError(ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Serves the credits page: a form whose image input posts the click position as mb.x and mb.y.
    ''' The view centre (xc, yc) moves by the click offset from the image centre (320, 200) divided
    ''' by the scale, and the scale doubles, so each click zooms in twice around the point clicked.
    ''' </summary>
    Private Sub Credits()

        Dim x, y As Double
        Dim scale As Double
        x = PortalHelper.SafeCDouble(System.Web.HttpContext.Current.Request.Params("xc"), 0.0)
        y = PortalHelper.SafeCDouble(System.Web.HttpContext.Current.Request.Params("yc"), 0.0)
        scale = PortalHelper.SafeCDouble(System.Web.HttpContext.Current.Request.Params("s"), 100.0)

        ' With xc 0, s 100 and a click at mb.x 420, x becomes 0 + (420 - 320) / 100 = 1 and the
        ' next scale is 200. A missing click defaults to the centre, so the first view only
        ' doubles the default scale to 200.
        x += (PortalHelper.SafeCDouble(System.Web.HttpContext.Current.Request.Params("mb.x"), 320) - 320) / scale
        y += (PortalHelper.SafeCDouble(System.Web.HttpContext.Current.Request.Params("mb.y"), 200) - 200) / scale
        scale *= 2

        System.Web.HttpContext.Current.Response.Clear()
        System.Web.HttpContext.Current.Response.ContentType = "text/html"
        System.Web.HttpContext.Current.Response.Write( _
            "<html><body><form method=GET action=""PortalSite.aspx""><input type=hidden name=""aftercube"" value=""1""><input type=hidden name=""xc"" value=""" & x & """><input type=hidden name=""yc"" value=""" & y & """><input type=hidden name=""s"" value=""" & scale & """><input name=mb type=image src=""PortalSite.aspx?aftercubei=1&xc=" & x & "&yc=" & y & "&s=" & scale & """></form></body></html>")

        System.Web.HttpContext.Current.Response.End()

    End Sub

    Private Sub CreditsImage()

        ' The image is costly to compute, so the request thread runs at lowest priority; the
        ' Finally block restores the old priority even if drawing or sending fails.
        Dim oldPr As System.Threading.ThreadPriority = System.Threading.Thread.CurrentThread.Priority
        Try

            System.Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Lowest

            Dim x, y As Double
            Dim scale As Double
            x = PortalHelper.SafeCDouble(System.Web.HttpContext.Current.Request.Params("xc"), 0.0)
            y = PortalHelper.SafeCDouble(System.Web.HttpContext.Current.Request.Params("yc"), 0.0)
            scale = PortalHelper.SafeCDouble(System.Web.HttpContext.Current.Request.Params("s"), 100.0)

            ' Draws a 640 by 400 image of the Mandelbrot set. Each pixel (u, v) maps to c = (x +
            ' (u - 320) / scale, y + (v - 200) / scale), the same mapping Credits uses to move the
            ' centre.
            Using b As New Bitmap(640, 400, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            Dim u As Integer, v As Integer
            For u = 0 To 639
                For v = 0 To 399
                    Dim Re, Im, newRe, newIm, oldRe, oldIm As Double
                    Re = x + (u - 320) / scale
                    Im = y + (v - 200) / scale
                    oldRe = Re
                    oldIm = Im
                    newRe = oldRe * oldRe
                    newIm = oldIm * oldIm
                    Dim iter As Integer = 0
                    Dim maxiter As Integer = 1000
                    ' Iterates z = z squared plus c, keeping the squared real and imaginary parts
                    ' in newRe and newIm. It stops once the squared magnitude reaches 4 or after
                    ' 1000 steps; pixels that never escape stay black.
                    While (newRe + newIm < 4 And iter < maxiter)
                        oldIm = 2 * oldRe * oldIm + Im
                        oldRe = newRe - newIm + Re
                        newRe = oldRe * oldRe
                        newIm = oldIm * oldIm
                        iter += 1
                    End While
                    Dim c As Color = Color.Black
                    If iter < maxiter Then

                        ' A Static local keeps its palette of four RGB colours across calls on
                        ' this instance; it is filled on first use.
                        Static ag As Integer()() = New Integer(3)() {}   ' array of 4 colors
                        If ag(0) Is Nothing Then
                            ag(0) = New Integer() {0, 255, 0}
                            ag(1) = New Integer() {0, 0, 255}
                            ag(2) = New Integer() {255, 255, 0}
                            ag(3) = New Integer() {255, 255, 255}
                        End If
                        ' mu is a smoothed escape count. mu2 = (mu Mod 64) * 4 blends between two
                        ' colours, g = (CInt(mu) >> 6) And 3 picks the band colour and g2 the next
                        ' one cyclically. For mu 100: mu2 = 144, g = 1, g2 = 2, giving red
                        ' (255*144 + 0*111) >> 8 = 143, green 143 and blue (0*144 + 255*111) >> 8
                        ' = 110.
                        Dim mu As Double = iter + 1 - System.Math.Log(System.Math.Log(Math.Sqrt(newRe + newIm))) / System.Math.Log(2)
                        Dim mu2 As Double = (mu Mod 64) * 4

                        Dim g As Integer = CInt(mu) >> 6 And 3
                        Dim g2 As UInt16 = CType((g + 1) And 3, UInt16)
                        ' Clamping keeps the blend weight within 0 to 255 so each channel stays a
                        ' valid colour byte.
                        If (mu2 < 0.0) Then mu2 = 0.0
                        If (mu2 > 255.0) Then mu2 = 255.0
                        c = Color.FromArgb(255, (ag(g2)(0) * mu2 + ag(g)(0) * (255 - mu2)) >> 8, (ag(g2)(1) * mu2 + ag(g)(1) * (255 - mu2)) >> 8, (ag(g2)(2) * mu2 + ag(g)(2) * (255 - mu2)) >> 8)
                    End If
                    b.SetPixel(u, v, c)
                Next
            Next

            System.Web.HttpContext.Current.Response.Clear()

            Using result As New MemoryStream()
                ' The bitmap is encoded as PNG in memory and written with an image/png content
                ' type.
                b.Save(result, Imaging.ImageFormat.Png)
                System.Web.HttpContext.Current.Response.ContentType = "image/png"
                System.Web.HttpContext.Current.Response.BinaryWrite(result.ToArray)
            End Using
            End Using
            ' Ending the response stops any page rendering after the image.
            System.Web.HttpContext.Current.Response.End()

        Finally
            System.Threading.Thread.CurrentThread.Priority = oldPr

        End Try
    End Sub
End Class
