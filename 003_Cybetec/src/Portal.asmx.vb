Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data

''' <summary>
''' Portal is a SOAP web service for administering portal domains and sites. Most web methods first
''' resolve a domain or site by name through the PortalSites property, then act on it, and persist
''' domain-level changes with SaveDomain.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://velmelix.com/webservices/")> _
<System.ComponentModel.LicenseProvider(GetType(LicFileLicenseProvider))> _
Public Class Portal
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Both culture settings are set to invariant on the request thread, so number and enum parsing
    ''' later in the class does not depend on the server's regional settings. SetSiteProperties
    ''' relies on this when it uses IsNumeric and CType on the status string.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.InvariantCulture
    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    'Clean up any resources being used.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only on an explicit Dispose. A finalizer call passes
        ' False and skips them, then still lets the base class clean up.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub


    ''' <summary>
    ''' Every lookup in this class goes through this property, which returns PortalSites.Sites.
    ''' Domains are indexed by domain name, and sites by site name.
    ''' </summary>
    Protected ReadOnly Property PortalSites() As PortalSites
        Get
            Return PortalSites.Sites
        End Get
    End Property


    ''' <summary>
    ''' Returns the domain collection flattened by ToStringArray, so a client can discover the valid
    ''' SiteDomain arguments for the other methods.
    ''' </summary>
    <WebMethod(Description:="Get list of Site Domains")> _
    Public Function Domains() As String()
        Return PortalSites.Domains.ToStringArray
    End Function

    ''' <summary>The site a web service call signs in on: the Default domain's default site, as PortalSite.aspx without a site name opens it.</summary>
    Private Class ServiceSite
        Inherits PortalSite
        Public Sub New()
            SetSite(Nothing)
        End Sub
    End Class

    ''' <summary>
    ''' EnableSession gives the call access to ASP.NET session state. The client sends the plain
    ''' password. It is hashed here with PortalUser.HashPassword in a DataContext built on the
    ''' service site, and the resulting hash is what PortalUser.Login checks. The method returns
    ''' Login's Boolean result directly.
    ''' </summary>
    <WebMethod(Description:="Login", EnableSession:=True)> _
    Public Function Login(ByVal UserName As String, ByVal Password As String) As Boolean
        Dim Site As New ServiceSite()
        Dim DataContext As New PortalData.DataContext(Site, Site, Nothing, Nothing)
        Dim PasswordHash As String = PortalUser.HashPassword(DataContext, Nothing, Password)
        Return PortalUser.Login(DataContext, UserName, PasswordHash, False)
    End Function

    ''' <summary>
    ''' Delegates to PortalUser.Logout with the current HTTP context. AddSite calls this on a remote
    ''' instance after a copy.
    ''' </summary>
    <WebMethod(Description:="Logout")> _
    Public Sub Logout()
        PortalUser.Logout(HttpContext.Current)
    End Sub

    ''' <summary>
    ''' An unknown domain returns Nothing to the caller instead of raising a SOAP fault.
    ''' </summary>
    <WebMethod(Description:="Get the list of Sites for a Site Domain")> _
    Public Function Sites(ByVal SiteDomain As String) As String()
        Dim Domain As PortalSites.DomainInfo = PortalSites.Domains(SiteDomain)
        If Domain IsNot Nothing Then
            Return Domain.Sites.ToStringArray
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates a site in one of two modes. With an empty CopySiteName, it builds a blank site whose
    ''' root item inherits from Standard.PortalSite. Otherwise it copies an item tree, either
    ''' exported from another portal's web service when CopySiteUrl is given, or taken from a site
    ''' in this portal. It returns True when a site was created. It returns False when a copy was
    ''' requested but no source item was obtained. It throws when the target domain is unknown or
    ''' creating or saving the site fails.
    ''' </summary>
    <PortalAction.Invokable(Title:="Create a Site"), WebMethod(Description:="Add a Site to a Domain")> _
    Public Function AddSite(ByVal SiteDomain As String _
                            , ByVal SiteName As String _
                            , ByVal CopySiteDomain As String _
                            , ByVal CopySiteName As String _
                            , ByVal CopySiteItemName As String _
                            , ByVal CopySiteUrl As String _
                            , ByVal CopySiteRemoteUsername As String _
                            , ByVal CopySiteRemotePassword As String _
                            ) As Boolean
        Dim Domain As PortalSites.DomainInfo = PortalSites.Domains(SiteDomain)
        If Domain IsNot Nothing Then
            Dim SourceSite As PortalSites.SiteInfo = Nothing
            Dim SourceItemData As System.Xml.XmlNode = Nothing
            Dim SourceItem As IPortalItem
            SourceItem = Nothing
            ' A non-empty CopySiteName selects copy mode. An empty source domain falls back to
            ' "Default".
            If CopySiteName <> "" Then
                If CopySiteDomain = "" Then
                    CopySiteDomain = "Default"
                End If
                If CopySiteUrl <> "" Then
                    Dim Portal As New RemotePortal.Portal()
                    ' CopySiteUrl must be the remote portal's base address, because "/Portal.asmx"
                    ' is appended to it to reach the same service on the other server.
                    Dim PortalUri As New Uri(CopySiteUrl & "/Portal.asmx")
                    Portal.Url = PortalUri.ToString
                    ' The remote login is only attempted when a user name is given. Otherwise the
                    ' export is requested anonymously.
                    If CopySiteRemoteUsername <> "" Then
                        Portal.Login(CopySiteRemoteUsername, CopySiteRemotePassword)
                    End If
                    Try
                        ' IncludeChildren is True, so the whole item subtree is fetched.
                        ' InheritedSettings is False, so the export does not ask for settings the
                        ' item inherits.
                        SourceItemData = Portal.GetPortalItemData(CopySiteDomain, CopySiteName, CopySiteItemName, True, False)
                    Finally
                        Try
                            If CopySiteRemoteUsername <> "" Then
                                Portal.Logout()
                            End If
                        Catch
                        End Try
                    End Try
                ElseIf CopySiteName <> "" Then
                    ' For a local copy, a missing source domain or source site is reported as an
                    ' exception rather than as False.
                    Dim DomainCopyFrom As PortalSites.DomainInfo = PortalSites.Domains(CopySiteDomain)
                    If DomainCopyFrom Is Nothing Then
                        Throw New Exception(String.Format("Site could not be copied. Source domain '{0}' does not exist.", CopySiteDomain))
                    End If
                    SourceSite = DomainCopyFrom.Sites(CopySiteName)
                    ' An empty item name defaults to the site name, because a site's root item
                    ' carries the site's name, as in the blank-site branch below and in
                    ' GetPortalItemData.
                    If CopySiteItemName = "" Then
                        CopySiteItemName = CopySiteName
                    End If
                    If SourceSite Is Nothing Then
                        Throw New Exception(String.Format("Site could not be copied. Source site '{0}' does not exist.", CopySiteName))
                    End If
                    Dim SourceItemRepository As IPortalItemRepository = SourceSite.PortalItems(Nothing, False)
                    SourceItem = SourceItemRepository(CopySiteItemName)
                ElseIf CopySiteItemName <> "" Then
                    Dim MemoryRepository As New PortalItemRepositoryMemory()
                    MemoryRepository.RelatedRepositories.Add(PortalSites.StandardItems)
                    MemoryRepository.RelatedRepositories.Add(PortalSites.ModulesItems)
                    SourceItem = PortalItemHelper.FindItem(CopySiteItemName, MemoryRepository)
                End If
                ' Reaching this point with neither source found creates no site and ends in Return
                ' False at the bottom.
                If SourceItemData IsNot Nothing OrElse SourceItem IsNot Nothing Then
                    ' A Nothing result from Domain.AddSite is turned into an exception before
                    ' anything is saved.
                    Dim Site As PortalSites.SiteInfo = Domain.AddSite(SiteName)
                    If Site Is Nothing Then
                        Throw New Exception(String.Format("Could not create site '{0}.{1}'.", Domain.Name, SiteName))
                    End If
                    ' The domain is saved before any items are copied. If saving fails, the
                    ' in-memory site is removed again, so the registry does not list a site that
                    ' was never stored.
                    If Not Domain.SaveDomain(Nothing) Then
                        Domain.Sites.Remove(Site)
                        Throw New Exception(String.Format("Could not save domain '{0}'.  Site '{1}' was not created.", Domain.Name, SiteName))
                    End If
                    If SourceItem IsNot Nothing Then
                        Dim CopyItem As IPortalItem
                        Dim RepositorySite As IPortalItemRepository = Site.PortalItems(Nothing, False)
                        ' ImportCopyWithChildren creates copies of the source item and its
                        ' descendants in the new site's repository. The copy is attached to the
                        ' repository's collection when one exists, then renamed so the root item
                        ' matches the new site name, and finally the whole tree is saved.
                        CopyItem = PortalItemHelper.ImportCopyWithChildren(RepositorySite, SourceItem, False, Inheritance.ConnectAll)
                        If RepositorySite.Collection IsNot Nothing Then
                            RepositorySite.Collection.AttachChild(CopyItem)
                        End If
                        CopyItem.ItemName = SiteName
                        PortalItemHelper.SaveRecursive(CopyItem)
                    ElseIf SourceItemData IsNot Nothing Then
                        Dim CopyItem As IPortalItem
                        Dim RepositorySite As IPortalItemRepository = Site.PortalItems(Nothing, False)
                        ' The remote export is an element node, so it is cast to XmlElement for
                        ' ImportFromXML. Inheritance is connected again after the item is
                        ' attached, and only then is it renamed and saved.
                        CopyItem = PortalItemHelper.ImportFromXML(RepositorySite, Nothing, CType(SourceItemData, System.Xml.XmlElement), True, Inheritance.ConnectAll)
                        If RepositorySite.Collection IsNot Nothing Then
                            RepositorySite.Collection.AttachChild(CopyItem)
                        End If
                        PortalItemHelper.ConnectInheritance(CopyItem, Inheritance.ConnectAll)
                        CopyItem.ItemName = SiteName
                        PortalItemHelper.SaveRecursive(CopyItem)
                    End If
                    Return True
                End If
            Else
                ' Blank-site path: the domain is saved first, as in the copy path, and then a
                ' single root item is created, marked with the "Site" subtype and given its
                ' inheritance.
                Dim RootItem As IPortalItem
                Dim RepositorySite As IPortalItemRepository
                Dim Site As PortalSites.SiteInfo = Domain.AddSite(SiteName)
                If Site Is Nothing Then
                    Throw New Exception("Could not create site '" & Domain.Name & "." & SiteName & "'.")
                End If
                If Not Domain.SaveDomain(Nothing) Then
                    Domain.Sites.Remove(Site)
                    Throw New Exception(String.Format("Could not save domain '{0}' to create site '{1}'.", Domain.Name, SiteName))
                End If
                RepositorySite = Site.PortalItems(Nothing, False)
                If RepositorySite Is Nothing Then
                    Throw New Exception(String.Format("Could not get items for site '{0}.{1}'.", Domain.Name, SiteName))
                End If
                RootItem = RepositorySite.CreateItem(SiteName)
                If RootItem Is Nothing Then
                    Throw New Exception(String.Format("Could not create root item for site '{0}.{1}'.", Domain.Name, SiteName))
                End If
                RootItem.ItemName = SiteName
                PortalItemHelper.SetSubType(RootItem, "Site")
                If RepositorySite.Collection IsNot Nothing Then
                    RepositorySite.Collection.AttachChild(RootItem)
                End If
                ' InheritsFromName must be set before ConnectInheritance, because the connection
                ' is resolved from that name. SaveRecursive then stores the root together with
                ' whatever the connection created.
                RootItem.InheritsFromName = "Standard.PortalSite"
                PortalItemHelper.ConnectInheritance(RootItem, Inheritance.ConnectAll)
                PortalItemHelper.SaveRecursive(RootItem)
                Return True
            End If
        Else
            ' An unknown target domain always throws, in both modes.
            Throw New Exception(String.Format("Site could not be created. Domain '{0}' does not exist.", SiteDomain))
        End If
        Return False
    End Function

    ''' <summary>
    ''' If SiteDomain does not name a domain, the site is looked up by name across the registry, and
    ''' its own domain and name are used instead. The site is removed first and the domain is saved
    ''' afterwards, and each step throws on failure. Error messages quote the SiteDomain string
    ''' exactly as the caller passed it.
    ''' </summary>
    <WebMethod(Description:="Remove a Site from a Domain"), PortalAction.Invokable(Title:="Remove a Site")> _
    Public Function RemoveSite(ByVal SiteDomain As String, ByVal SiteName As String) As Boolean
        Dim Domain As PortalSites.DomainInfo = PortalSites.Domains(SiteDomain)
        If Domain Is Nothing Then
            Dim Site As PortalSites.SiteInfo = PortalSites.Sites(SiteName)
            If Site IsNot Nothing Then
                Domain = Site.Domain
                SiteName = Site.Name
            End If
        End If
        If Domain IsNot Nothing Then
            If Not Domain.RemoveSite(SiteName) Then
                Throw New Exception(String.Format("Site '{0}' could not be removed from domain '{1}'.", SiteName, SiteDomain))
            End If
            If Not Domain.SaveDomain(Nothing) Then
                Throw New Exception(String.Format("Domain '{0}' could not be saved.", SiteDomain))
            End If
        Else
            Throw New Exception(String.Format("Site could not be removed. Domain '{0}' does not exist and domain could not be determined from Site '{1}'.", SiteDomain, SiteName))
        End If
        Return True
    End Function

    ''' <summary>
    ''' status accepts either a number or a SiteStatus member name. For example, "2" goes through
    ''' IsNumeric and CType to the enum value 2, while a name goes through Enum.Parse, which is
    ''' case-sensitive and throws for an unknown name. The site is found in the named domain, or
    ''' across all domains when the domain is unknown.
    ''' </summary>
    <WebMethod(Description:="Change Site Properties"), PortalAction.Invokable(Title:="Change Site Properties")> _
    Public Function SetSiteProperties(ByVal SiteDomain As String _
                                    , ByVal SiteName As String _
                                    , ByVal Description As String _
                                    , ByVal status As String _
                                    ) As Boolean
        Dim Domain As PortalSites.DomainInfo = PortalSites.Domains(SiteDomain)
        Dim Site As PortalSites.SiteInfo
        If Domain Is Nothing Then
            Site = PortalSites.Sites(SiteName)
        Else
            Site = Domain.Sites(SiteName)
        End If
        If Site IsNot Nothing Then
            Site.Description = Description
            If IsNumeric(status) Then
                Site.Status = CType(status, PortalSites.SiteInfo.SiteStatus)
            Else
                Site.Status = CType([Enum].Parse(GetType(PortalSites.SiteInfo.SiteStatus), status), PortalSites.SiteInfo.SiteStatus)
            End If
            ' The save goes through the site's own Domain, which also covers the case where the
            ' site was found without a valid SiteDomain.
            Site.Domain.SaveDomain(Nothing)
            Return True
        Else
            Throw New Exception(String.Format("Site could not be found. Domain '{0}' Site '{1}'.", SiteDomain, SiteName))
        End If
    End Function

    ''' <summary>
    ''' Uses the same domain-then-global lookup as SetSiteProperties, then calls CheckIntegrity with
    ''' True. An unknown site throws.
    ''' </summary>
    <WebMethod(Description:="Correct all known site issues"), PortalAction.Invokable(Title:="Repair site configuration")> _
    Public Function FixSite(ByVal SiteDomain As String, ByVal SiteName As String) As Boolean
        Dim Domain As PortalSites.DomainInfo = PortalSites.Domains(SiteDomain)
        Dim Site As PortalSites.SiteInfo
        If Domain Is Nothing Then
            Site = PortalSites.Sites(SiteName)
        Else
            Site = Domain.Sites(SiteName)
        End If
        If Site IsNot Nothing Then
            Site.CheckIntegrity(True)
            Return True
        Else
            Throw New Exception(String.Format("Site could not be found. Domain '{0}' Site '{1}'.", SiteDomain, SiteName))
        End If
    End Function

    ''' <summary>
    ''' Exports one item as XML. The export is written under a temporary "Root" element of a new
    ''' document, and the first child is returned, which is the exported item node itself. It
    ''' returns Nothing when the domain or site is unknown. AddSite consumes this method from remote
    ''' portals.
    ''' </summary>
    <WebMethod(Description:="Get Portal Item Data")> _
    Public Function GetPortalItemData(ByVal SiteDomain As String, ByVal SiteName As String, ByVal ItemName As String, ByVal IncludeChildren As Boolean, ByVal InheritedSettings As Boolean) As System.Xml.XmlNode
        Dim Domain As PortalSites.DomainInfo = PortalSites.Domains(SiteDomain)
        If Domain IsNot Nothing Then
            Dim PortalSite As PortalSites.SiteInfo = Domain.Sites(SiteName)
            If PortalSite IsNot Nothing Then
                Dim SiteRepository As IPortalItemRepository = PortalSite.PortalItems(Nothing, False)
                ' An empty ItemName selects the site's root item, which is named after the site.
                If ItemName = "" Then
                    ItemName = SiteName
                End If
                Dim Item As IPortalItem = SiteRepository.GetItem(ItemName)
                Dim ItemRoot As System.Xml.XmlNode
                Dim Doc As New System.Xml.XmlDocument()
                ItemRoot = Doc.CreateElement("Root")
                PortalItemHelper.ExportToXML(Item, ItemRoot, IncludeChildren, InheritedSettings)
                Return ItemRoot.FirstChild
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the names of the item's children in the Active state only. When there are no such
    ''' children, the bounds become (-1), which gives a zero-length array rather than Nothing.
    ''' </summary>
    <WebMethod(Description:="Get Portal Item Children")> _
    Public Function GetPortalItemChildren(ByVal SiteDomain As String, ByVal SiteName As String, ByVal ItemName As String) As String()
        Dim Doc As New System.Xml.XmlDocument()
        Dim Domain As PortalSites.DomainInfo = PortalSites.Domains(SiteDomain)
        If Domain IsNot Nothing Then
            Dim PortalSite As PortalSites.SiteInfo = Domain.Sites(SiteName)
            If PortalSite IsNot Nothing Then
                Dim SiteRepository As IPortalItemRepository = PortalSite.PortalItems(Nothing, False)
                If ItemName = "" Then
                    ItemName = SiteName
                End If
                Dim Item As IPortalItem = SiteRepository.GetItem(ItemName)
                Dim Children As IList = Item.Children(PortalItemState.Active)
                Dim response(Children.Count - 1) As String
                For I As Integer = 0 To Children.Count - 1
                    response(I) = CType(Children.Item(I), IPortalItem).ItemName
                Next
                Return response
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Imports an XML element as a new item in the site repository, connects its inheritance, and
    ''' optionally attaches it under the item named ItemRootName. It returns False instead of
    ''' throwing when the domain, site, repository or import result is missing.
    ''' </summary>
    <WebMethod(Description:="Insert Portal Item")> _
    Public Function InsertPortalItem(ByVal SiteDomain As String _
                                    , ByVal SiteName As String _
                                    , ByVal ItemRootName As String _
                                    , ByVal Item As System.Xml.XmlNode) As Boolean
        Dim Domain As PortalSites.DomainInfo = PortalSites.Domains(SiteDomain)
        If Domain IsNot Nothing Then
            Dim PortalSite As PortalSites.SiteInfo = Domain.Sites(SiteName)
            If PortalSite IsNot Nothing Then
                Dim SiteRepository As IPortalItemRepository = PortalSite.PortalItems(Nothing, False)
                If SiteRepository IsNot Nothing Then
                    Dim Newitem As IPortalItem = PortalItemHelper.ImportFromXML(SiteRepository, SiteRepository, CType(Item, System.Xml.XmlElement), True, Inheritance.ConnectAll)
                    If Newitem IsNot Nothing Then
                        PortalItemHelper.ConnectInheritance(Newitem, Inheritance.ConnectAll)
                        If ItemRootName <> "" Then
                            Dim ItemRoot As IPortalItem = SiteRepository.GetItem(ItemRootName)
                            If ItemRoot IsNot Nothing Then
                                ItemRoot.AttachChild(Newitem)
                                ' After attaching, Newitem points to the parent, so SaveRecursive
                                ' stores the parent with its new child. If ItemRootName is empty
                                ' or not found, the new item is saved on its own.
                                Newitem = ItemRoot
                            End If
                        End If
                        PortalItemHelper.SaveRecursive(Newitem)
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Shared lookup for the template, reload and default-site methods. It uses the named domain
    ''' when it exists, otherwise a registry-wide search by site name. A known domain without that
    ''' site gives Nothing, with no fallback search.
    ''' </summary>
    Private Function FindSite(ByVal SiteDomain As String, ByVal SiteName As String) As PortalSites.SiteInfo
        Dim Domain As PortalSites.DomainInfo = PortalSites.Domains(SiteDomain)
        Dim Site As PortalSites.SiteInfo
        If Domain Is Nothing Then
            Site = PortalSites.Sites(SiteName)
            If Site IsNot Nothing Then
                Domain = Site.Domain
                SiteName = Site.Name
            End If
        Else
            Site = Domain.Sites(SiteName)
        End If
        Return Site
    End Function

    ''' <summary>
    ''' TemplateResUrl is passed unchanged to SetSiteTemplate. An unknown site throws.
    ''' </summary>
    <WebMethod(Description:="Change the template for a site."), PortalAction.Invokable(Title:="Change Site Template")> _
    Public Function ChangeTemplate(ByVal SiteDomain As String, ByVal SiteName As String, ByVal TemplateResUrl As String) As Boolean
        Dim Site As PortalSites.SiteInfo = FindSite(SiteDomain, SiteName)
        If Site IsNot Nothing Then
            Site.SetSiteTemplate(TemplateResUrl)
            Return True
        End If
        Throw New Exception(String.Format("Site '{0}' could not be found for domain '{1}'.", SiteName, SiteDomain))
    End Function

    ''' <summary>
    ''' Same as ChangeTemplate, except that it calls SaveSiteTemplate with the given resource URL.
    ''' </summary>
    <WebMethod(Description:="Save the template for a site."), PortalAction.Invokable(Title:="Save Site Template")> _
    Public Function SaveTemplate(ByVal SiteDomain As String, ByVal SiteName As String, ByVal TemplateResUrl As String) As Boolean
        Dim Site As PortalSites.SiteInfo = FindSite(SiteDomain, SiteName)
        If Site IsNot Nothing Then
            Site.SaveSiteTemplate(TemplateResUrl)
            Return True
        End If
        Throw New Exception(String.Format("Site '{0}' could not be found for domain '{1}'.", SiteName, SiteDomain))
    End Function

    ''' <summary>
    ''' Calls Site.Reload, described by its web method as reloading the site's portal items from
    ''' storage. An unknown site throws.
    ''' </summary>
    <WebMethod(Description:="Reload the Portal Items for a site from storage."), PortalAction.Invokable(Title:="Reload Site")> _
    Public Function ReloadSite(ByVal SiteDomain As String, ByVal SiteName As String) As Boolean
        Dim Site As PortalSites.SiteInfo = FindSite(SiteDomain, SiteName)
        If Site IsNot Nothing Then
            Site.Reload(Nothing)
            Return True
        End If
        Throw New Exception(String.Format("Site '{0}' could not be found for domain '{1}'.", SiteName, SiteDomain))
    End Function

    ''' <summary>
    ''' ResUrl is resolved through PortalFile.ResourceUrl to a file area and a path within it. The
    ''' file list under that path, filtered and optionally including subdirectories, comes back as a
    ''' DataSet. A URL that maps to no area returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Get a list of the files in a file area."), PortalAction.Invokable(Title:="Get File Area File List")> _
    Public Function FileAreaFileList(ByVal ResUrl As String, ByVal Filter As String, ByVal SubDirs As Boolean) As DataSet
        Dim File As New PortalFile.ResourceUrl(Nothing, ResUrl, Nothing)
        If File.Area IsNot Nothing Then
            Return File.Area.GetRelFileDataSet(File.PathFilename, New PortalData.DataContext(CType(Nothing, PortalData.DataContext), Nothing, Nothing, Nothing), Filter, SubDirs, False)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores Site.Name as the registry spells it rather than the caller's string, then saves the
    ''' domain. An unknown site returns False rather than throwing.
    ''' </summary>
    <WebMethod(Description:="Set the default site for a domain."), PortalAction.Invokable(Title:="Set Default Site")> _
    Public Function SetDefaultSite(ByVal SiteDomain As String, ByVal SiteName As String) As Boolean
        Dim Site As PortalSites.SiteInfo = FindSite(SiteDomain, SiteName)
        If Site IsNot Nothing Then
            Site.Domain.DefaultSiteName = Site.Name
            Site.Domain.SaveDomain(Nothing)
            Return True
        End If
        Return False
    End Function

End Class
