Imports System.Data
Imports System.IO
Imports System.Security.Principal
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.Services.Protocols
Imports System.Xml
Imports Cybetec
Imports Xunit

' Issue 16: the Portal.asmx web service (J45-J60) over SOAP 1.1, through the library's own client
' (RemotePortal.Portal), and over HTTP POST; the integrity check (J27); the sites administration
' sources (J28).

Public Class PortalServiceSite
    Inherits InstalledSite
    Public Sub New()
        MyBase.New(8199)
    End Sub
End Class

Public Class PortalServiceTests
    Implements IClassFixture(Of PortalServiceSite)

    Private ReadOnly m_site As PortalServiceSite

    Public Sub New(ByVal site As PortalServiceSite)
        m_site = site
        m_site.NewVisitor()
    End Sub

    ''' <summary>A SOAP 1.1 client of the site's Portal.asmx.</summary>
    Private Function Soap() As RemotePortal.Portal
        Dim client As New RemotePortal.Portal()
        client.Url = m_site.Url & "Portal.asmx"
        Return client
    End Function

    ''' <summary>An HTTP POST of the web method with the given "name=value" fields: the answer's XML.</summary>
    Private Function Post(ByVal method As String, ByVal ParamArray fields As String()) As XmlElement
        Dim form As New Dictionary(Of String, String)
        For Each field As String In fields
            form(field.Substring(0, field.IndexOf("="c))) = field.Substring(field.IndexOf("="c) + 1)
        Next
        Dim answer As SiteServer.Answer = m_site.Fetch("Portal.asmx/" & method, form)
        Assert.Equal(200, answer.Status)
        Dim doc As New XmlDocument()
        doc.LoadXml(answer.Text)
        Return doc.DocumentElement
    End Function

    Private Function SiteFile(ByVal name As String) As String
        Return File.ReadAllText(Path.Combine(m_site.Root, "Sites", name))
    End Function

    Private Function Page(ByVal site As String, Optional ByVal pageName As String = "") As String
        Return m_site.Fetch("PortalSite.aspx?Site=" & site & "&Page=" & pageName).Text
    End Function

    Private Shared Function Xml(ByVal text As String) As XmlElement
        Dim doc As New XmlDocument()
        doc.LoadXml(text)
        Return doc.DocumentElement
    End Function

    ' J45, J48, J53, J54, J59: domains, the sites of a domain, an item as XML, an item's children and
    ' the files of a file area; an unknown domain or site answers nothing.
    <Fact>
    Public Sub J45_J48_J53_J54_J59_DomainsSitesItemsAndFilesAreRead()
        Dim portal As RemotePortal.Portal = Soap()
        Assert.Equal(New String() {"Default", "Admin"}, portal.Domains())
        Dim adminSites As String() = portal.Sites("Admin")
        Assert.Equal("SitesAdmin", adminSites(0))
        Assert.Contains("Help", adminSites)
        Assert.Equal("true", Post("Sites", "SiteDomain=Nosuch").GetAttribute("nil", "http://www.w3.org/2001/XMLSchema-instance"))

        Dim about As XmlNode = portal.GetPortalItemData("Default", "Demo", "About", True, False)
        Assert.Equal("About", about.Attributes("name").Value)
        Assert.Equal("Standard.PortalNewPage", about.Attributes("inherits").Value)
        Assert.Equal("About this site", about.SelectSingleNode("portalitem[@name='AboutText']/setting[@name='Title' and not(@culture)]").InnerText)
        Assert.Null(about.SelectSingleNode("setting[@name='MenuShow']"))
        Assert.NotNull(portal.GetPortalItemData("Default", "Demo", "About", False, True).SelectSingleNode("setting[@name='MenuShow']"))
        Assert.Null(portal.GetPortalItemData("Default", "Nosuch", "", False, False))

        Dim children As New List(Of String)
        For Each child As XmlNode In Post("GetPortalItemChildren", "SiteDomain=Default", "SiteName=Demo", "ItemName=").ChildNodes
            children.Add(child.InnerText)
        Next
        Assert.Equal("Layout", children(0))
        Assert.Contains("Home", children)
        Assert.Contains("About", children)

        Dim files As DataTable = portal.FileAreaFileList("pres://Default.Demo/Templates/", "*.xml", False).Tables("FileList")
        Assert.Single(files.Select("Filename = 'Plain.xml'"))
    End Sub

    ' J46, J47: Login signs a user of the Default domain in through its AuthConfig item, and the pages
    ' see the sign-in; Logout runs the logout hook.
    <Fact>
    Public Sub J46_J47_LoginSignsInADefaultDomainUser()
        Assert.Equal("false", Post("Login", "UserName=designer", "Password=wrong").InnerText)
        Assert.Contains("You are not currently logged in.", Page("Default.Demo", "Login"))
        Assert.Equal("true", Post("Login", "UserName=designer", "Password=designer").InnerText)
        Dim login As String = Page("Default.Demo", "Login")
        Assert.Contains("You are currently logged in.", login)
        Assert.Contains("Only administrators see this pane.", login)
        Soap().Logout()
    End Sub

    ' J49, J50, J51, J60: a blank site, a copy of a local site and a copy fetched from a portal (this
    ' site's own Portal.asmx, signed in there) go into Default.Sites and their own .pi files; the
    ' site's properties, the default site and the removal are written back.
    <Fact>
    Public Sub J49_J50_J51_J60_SitesAreAddedChangedAndRemoved()
        Dim portal As RemotePortal.Portal = Soap()
        Assert.True(portal.AddSite("Default", "Blank", "", "", "", ""))
        Assert.Contains("Name=""Blank""", SiteFile("Default.Sites"))
        Dim blank As XmlElement = Xml(SiteFile("Default.Blank.pi"))
        Assert.Equal("Standard.PortalSite", blank.SelectSingleNode("portalitem[@name='Blank']/@inherits").Value)
        Assert.Equal("Site", blank.SelectSingleNode("portalitem/setting[@name='SubType']").InnerText)

        Dim copy As String() = {"SiteDomain=Default", "CopySiteDomain=Default", "CopySiteName=Demo", "CopySiteItemName="}
        Assert.Equal("true", Post("AddSite", copy.Concat({"SiteName=Copy", "CopySiteUrl=", "CopySiteRemoteUsername=", "CopySiteRemotePassword="}).ToArray()).InnerText)
        Assert.Contains("About this site", Page("Default.Copy", "About"))
        Assert.Equal("true", Post("AddSite", copy.Concat({"SiteName=Fetched", "CopySiteUrl=" & m_site.Url.TrimEnd("/"c),
                                                          "CopySiteRemoteUsername=designer", "CopySiteRemotePassword=designer"}).ToArray()).InnerText)
        Assert.NotNull(Xml(SiteFile("Default.Fetched.pi")).SelectSingleNode("portalitem[@name='Fetched']/portalitem[@name='About']"))
        Assert.Contains("About this site", Page("Default.Fetched", "About"))
        Dim fault As SoapException = Assert.Throws(Of SoapException)(Function() portal.AddSite("Nosuch", "X", "", "", "", ""))
        Assert.Contains("Domain 'Nosuch' does not exist.", fault.Message)

        Assert.Equal("true", Post("SetSiteProperties", "SiteDomain=Default", "SiteName=Blank", "Description=Made by a test", "status=Hidden").InnerText)
        Dim site As XmlNode = Xml(SiteFile("Default.Sites")).SelectSingleNode("*[@Name='Blank']")
        Assert.Equal("Hidden", site.Attributes("Status").Value)
        Assert.Equal("Made by a test", site.InnerText)
        Assert.True(portal.SetDefaultSite("Default", "Copy"))
        Assert.Equal("Copy", Xml(SiteFile("Default.Sites")).GetAttribute("DefaultSiteName"))
        Assert.False(portal.SetDefaultSite("Default", "Nosuch"))
        Assert.True(portal.SetDefaultSite("Default", "Demo"))

        Assert.True(portal.RemoveSite("Default", "Copy"))
        Assert.DoesNotContain("Name=""Copy""", SiteFile("Default.Sites"))
        Assert.False(Xml(SiteFile("Default.Copy.pi")).HasChildNodes)
        Assert.Throws(Of SoapException)(Function() portal.RemoveSite("Default", "Copy"))
    End Sub

    ' J55, J58: an inserted item is saved and shown at once; a change of the site file shows only
    ' after the site is reloaded.
    <Fact>
    Public Sub J55_J58_ItemsAreInsertedAndTheSiteReloaded()
        Dim portal As RemotePortal.Portal = Soap()
        portal.AddSite("Default", "News", "", "", "", "")
        Dim item As XmlElement = Xml("<portalitem name=""Latest"" inherits=""Standard.PortalNewPage"" order=""0"" state=""Active"">" &
                                     "<portalitem name=""Headline"" inherits=""Modules.ActionButton"" order=""0"" state=""Active"">" &
                                     "<setting name=""Message"">First news</setting></portalitem></portalitem>")
        Assert.True(portal.InsertPortalItem("Default", "News", "News", item))
        Assert.NotNull(Xml(SiteFile("Default.News.pi")).SelectSingleNode("portalitem[@name='News']/portalitem[@name='Latest']/portalitem[@name='Headline']"))
        Assert.Contains("First news", Page("Default.News", "Latest"))
        Assert.False(portal.InsertPortalItem("Default", "Nosuch", "", item))

        Dim file As String = Path.Combine(m_site.Root, "Sites", "Default.News.pi")
        System.IO.File.WriteAllText(file, System.IO.File.ReadAllText(file).Replace("First news", "Second news"))
        Assert.Contains("First news", Page("Default.News", "Latest"))
        Assert.Equal("true", Post("ReloadSite", "SiteDomain=Default", "SiteName=News").InnerText)
        Assert.Contains("Second news", Page("Default.News", "Latest"))
        Assert.Throws(Of SoapException)(Function() portal.ReloadSite("Default", "Nosuch"))
    End Sub

    ' J56, J57: a site's layout is saved as a template file of the Templates file area, and a template
    ' replaces the layout of another site.
    <Fact>
    Public Sub J56_J57_TemplatesAreSavedAndApplied()
        Dim portal As RemotePortal.Portal = Soap()
        Assert.True(portal.SaveTemplate("Default", "Demo", "pres://Default.Demo/Templates/Demo.xml"))
        Dim saved As XmlElement = Xml(File.ReadAllText(Path.Combine(m_site.Root, "Templates", "Demo.xml")))
        Assert.Equal("portalitems", saved.Name)
        Assert.NotNull(saved.SelectSingleNode("portalitem[@name='Layout']/portalitem[@name='Menu']"))

        portal.AddSite("Default", "Styled", "", "", "", "")
        Assert.True(portal.ChangeTemplate("Default", "Styled", "pres://Default.Styled/Templates/Plain.xml"))
        Assert.Contains("A site made from the Plain template.", SiteFile("Default.Styled.pi"))
        Assert.Contains("A site made from the Plain template.", Page("Default.Styled"))
        Assert.Equal("true", Post("ChangeTemplate", "SiteDomain=Default", "SiteName=Styled", "TemplateResUrl=pres://Default.Styled/Templates/Demo.xml").InnerText)
        Dim styled As XmlNode = Xml(SiteFile("Default.Styled.pi")).SelectSingleNode("portalitem[@name='Styled']")
        Assert.Equal(1, styled.SelectNodes("portalitem[@name='Layout']").Count)
        Assert.NotNull(styled.SelectSingleNode("portalitem[@name='Layout']/portalitem[@name='Menu']"))
        Assert.DoesNotContain("Plain template", styled.OuterXml)

        Dim fault As SoapException = Assert.Throws(Of SoapException)(Function() portal.ChangeTemplate("Default", "Styled", "pres://Default.Styled/Templates/Nosuch.xml"))
        Assert.Contains("Template does not exist.", fault.Message)
    End Sub

    ' J27, J52: FixSite runs the integrity check with repairs: the action pane's checker moves an old
    ' setting name to the current one; an item whose class is unknown is left as it is.
    <Fact>
    Public Sub J27_J52_FixSiteRepairsWhatTheCheckersFix()
        Dim portal As RemotePortal.Portal = Soap()
        portal.AddSite("Default", "Aged", "", "", "", "")
        portal.InsertPortalItem("Default", "Aged", "Aged", Xml(
            "<portalitem name=""Old"" inherits=""Standard.PortalNewPage"" order=""0"" state=""Active"">" &
            "<portalitem name=""OldButton"" inherits=""Modules.ActionButton"" order=""0"" state=""Active""><setting name=""ActionText"">Old text</setting></portalitem>" &
            "<portalitem name=""Broken"" inherits=""Modules.NoSuchClass"" order=""1"" state=""Active"" /></portalitem>"))

        Assert.True(portal.FixSite("Default", "Aged"))
        Dim old As XmlNode = Xml(SiteFile("Default.Aged.pi")).SelectSingleNode("//portalitem[@name='Old']")
        Assert.Equal("Old text", old.SelectSingleNode("portalitem[@name='OldButton']/setting[@name='Message']").InnerText)
        Assert.Null(old.SelectSingleNode("portalitem[@name='OldButton']/setting[@name='ActionText']"))
        Assert.Equal("Modules.NoSuchClass", old.SelectSingleNode("portalitem[@name='Broken']/@inherits").Value)
        Dim fault As SoapException = Assert.Throws(Of SoapException)(Function() portal.FixSite("Default", "Nosuch"))
        Assert.Contains("Site could not be found.", fault.Message)
    End Sub
End Class

' J27, J28: the admin data sources as the panes of Admin.SitesAdmin build them (a DataProvider named
' on an item), in a request at a copy of the web root. The grids that show them on Admin.SitesAdmin
' need the list pane of issue 14.
Public Class SitesAdminSourceTests

    ''' <summary>A request whose virtual paths map under root.</summary>
    Private Class RootedRequest
        Inherits SimpleWorkerRequest
        Private ReadOnly m_root As String
        Public Sub New(ByVal root As String)
            MyBase.New("/", root, "PortalSite.aspx", "", New StringWriter())
            m_root = root
        End Sub
        Public Overrides Function MapPath(ByVal virtualPath As String) As String
            Return Path.Combine(m_root, virtualPath.TrimStart("~"c, "/"c))
        End Function
    End Class

    Private ReadOnly m_root As String = WebRoot.Copy()

    Public Sub New()
        ' the class items the site items inherit from
        For Each classes As String In {"Standard.pi", "Modules.pi"}
            File.Copy(Path.Combine(WebRoot.Shipped, classes), Path.Combine(m_root, classes))
        Next
        If HttpRuntime.AppDomainAppVirtualPath Is Nothing Then AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HttpContext.Current = New HttpContext(New RootedRequest(m_root))
        HttpContext.Current.User = New GenericPrincipal(New GenericIdentity("designer"), New String() {"admin"})
        ' the domains and site items another test's copy left in the cache
        For Each key As DictionaryEntry In HttpRuntime.Cache
            If CStr(key.Key) = "Sites" OrElse CStr(key.Key).StartsWith("PortalItems_") Then HttpRuntime.Cache.Remove(CStr(key.Key))
        Next
    End Sub

    ''' <summary>The repository an item with that DataProvider and "name=value" settings builds.</summary>
    Private Shared Function Source(ByVal provider As String, ByVal ParamArray settings As String()) As IPortalItemRepository
        Dim item As IPortalItem = New PortalItemRepositoryMemory().CreateItem("Source")
        item("DataProvider") = provider
        For Each setting As String In settings
            item(setting.Substring(0, setting.IndexOf("="c))) = setting.Substring(setting.IndexOf("="c) + 1)
        Next
        Return PortalData.DataCollection.BuildRepositoryFromItem(item, New PortalData.DataContext(CType(Nothing, PortalData.DataContext), item, Nothing, Nothing))
    End Function

    Private Shared Function Rows(ByVal rep As IPortalItemRepository) As List(Of IPortalItem)
        Return rep.Collection.Children(PortalItemState.Active).Cast(Of IPortalItem)().ToList()
    End Function

    ' J28: the sites of a domain (not its Domain site), saved back to the domain file; the file areas
    ' of a domain's sites; the status values; the items of another site.
    <Fact>
    Public Sub J28_AdminSourcesListAndSaveTheSitesOfADomain()
        Dim sites As IPortalItemRepository = Source("Cybetec.SitesDataRepository", "SitesDomainName=Default")
        Assert.Equal({"Default.Demo", "Default.Panes"}, Rows(sites).Select(Function(row) row("SiteID")))
        Dim demo As IPortalItem = Rows(sites)(0)
        Assert.Equal("Default.Demo", demo("SiteID"))
        Assert.Equal("True", demo("IsDefault"))
        Assert.Equal("Active", demo("StatusText"))
        demo("Status") = "8"
        demo("Description") = "Saved from the list"
        sites.SaveItem(demo)
        Dim saved As String = File.ReadAllText(Path.Combine(m_root, "Sites", "Default.Sites"))
        Assert.Contains("Status=""Hidden"" Name=""Demo""", saved)
        Assert.Contains("<Description>Saved from the list</Description>", saved)
        Assert.Empty(Rows(Source("Cybetec.SitesDataRepository", "SitesDomainName=Nosuch")))

        Dim area As IPortalItem = Assert.Single(Rows(Source("Cybetec.SiteAreasDataRepository", "SitesDomainName=Admin")))
        Assert.Equal("Admin.Help", area("SiteID"))
        Assert.Equal("HelpTopics", area("Name"))
        Assert.Equal("~/Help/", area("Path"))

        Assert.Equal({"Active", "Disabled", "Unavailable", "Protected", "Hidden", "Saveable"},
                     Rows(Source("Cybetec.SiteStatusDataRepository")).Select(Function(row) row("StatusTitle")))

        Dim items As IPortalItemRepository = Source("Cybetec.PortalSiteItemsDataRepository", "DomainName=Default", "SiteName=Demo")
        Assert.Equal("About this site", items("AboutText")("Title"))
        Assert.Null(Source("Cybetec.PortalSiteItemsDataRepository", "DomainName=Default", "SiteName=Nosuch"))
    End Sub

    ' J27: the report lists each kind of item with its counts; with FixProblems the checkers' repairs
    ' are saved to the site file.
    <Fact>
    Public Sub J27_IntegrityReportCountsPerTypeAndFixesOnRequest()
        Dim file As String = Path.Combine(m_root, "Sites", "Default.Demo.pi")
        System.IO.File.WriteAllText(file, System.IO.File.ReadAllText(file).Replace(
            "<setting name=""Message"">Back to the home page</setting>", "<setting name=""ActionText"">Back to the home page</setting>"))

        Dim report As List(Of IPortalItem) = Rows(Source("Cybetec.IntegrityReportDataRepository", "SiteID=Default.Demo", "FixProblems=False"))
        Dim buttons As IPortalItem = report.Single(Function(row) row("Inheritance") = "Modules.ActionButton")
        Assert.Equal("Cybetec.PortalActionPane", buttons("Control"))
        Assert.Equal(buttons("Count"), buttons("Checked"))
        Assert.Equal("1", buttons("Upgrades"))
        Assert.Equal("0", report.Single(Function(row) row("Inheritance") = "Standard.PortalSite")("Checked"))
        Assert.Contains("ActionText", System.IO.File.ReadAllText(file))

        Source("Cybetec.IntegrityReportDataRepository", "SiteID=Default.Demo", "FixProblems=True")
        Assert.DoesNotContain("ActionText", System.IO.File.ReadAllText(file))
        Assert.Null(Source("Cybetec.IntegrityReportDataRepository", "SiteID=Default.Nosuch"))
    End Sub
End Class
