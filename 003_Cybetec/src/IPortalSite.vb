''' <summary>
''' The site a pane runs in, reached through DataContext.Site: its items, styles and scripts,
''' page changes, URL building and failure reports. PortalSite implements it for the page and
''' PortalAdminSitePane for the admin site shown inside it.
''' </summary>
Public Interface IPortalSite

    ''' <summary>
    ''' What a request or URL asks for. The names are the values of the "format" URL parameter.
    ''' </summary>
    Enum Format
        Normal
        Content
        PageOnly
        XML
        GoogleSiteMap
        Download
        Thumbnail
        Icon16
        Icon32
        Icon48
        Icon64
        FileInfo
        FCKConnectorFiles
        FCKConnectorFolders
    End Enum

    Property Name() As String
    ReadOnly Property SiteInfo() As PortalSites.SiteInfo
    Property SiteItem() As IPortalItem
    ReadOnly Property SiteItems() As IPortalItemRepository
    ReadOnly Property Pages() As IList
    ReadOnly Property Styles() As PortalStyles
    ReadOnly Property Scripts() As PortalScript.ClientScriptCollection
    ReadOnly Property ActionSites() As PortalActionSitesCollection
    ReadOnly Property InstanceCache() As Hashtable

    Property AdminRequired() As Boolean
    Property AdminItem() As IPortalItem

    Function ChangePage(ByVal pageName As String, Optional ByVal sitename As String = Nothing, Optional ByVal options As PortalNavigateOptions = PortalNavigateOptions.Normal) As Boolean
    Sub ChangeAdminPage(ByVal pageName As String, Optional ByVal item As IPortalItem = Nothing)
    Sub ReloadPage()
    Sub ReloadPageNow()
    Sub ReportFailure(ByVal failureTask As String, Optional ByVal ex As Exception = Nothing, Optional ByVal informUser As Boolean = True)

    Function BuildUrlToItem(ByVal context As PortalData.DataContext) As String
    Function BuildUrlToItemAction(ByVal context As PortalData.DataContext, ByVal action As PortalAction) As String
    Function BuildUrlToItemContents(ByVal context As PortalData.DataContext, ByVal item As IPortalItem, ByVal dataType As Format) As String
    Function BuildUrlToSitePage(ByVal context As PortalData.DataContext, ByVal sitename As String, ByVal pagename As String, ByVal format As Format) As String
    Function BuildUrlToResource(ByVal context As PortalData.DataContext, ByVal resUrl As String, ByVal format As Format) As String
    Function BuildUrlToResource(ByVal context As PortalData.DataContext, ByVal siteinfo As PortalSites.SiteInfo, ByVal areaname As String, ByVal pathFilename As String, ByVal datatype As Format) As String
    Function GetResourceUrlFromUrl(ByVal context As PortalData.DataContext, ByVal Url As String, ByRef datatype As Format) As String

    Sub LaunchBrowser(ByVal url As String, ByVal target As String, ByVal dataType As Format)
    Sub LaunchPopup(ByVal url As String, ByVal target As String, ByVal width As Integer, ByVal height As Integer, ByVal title As Boolean, ByVal resizable As Boolean, ByVal scrollable As Boolean, ByVal options As String)
    Sub AddPopup(ByVal ctrl As System.Web.UI.Control)

End Interface
