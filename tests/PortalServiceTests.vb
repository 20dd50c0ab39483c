Imports System.Data
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.Services.Protocols
Imports System.Xml
Imports Cybetec
Imports Xunit

' The Portal.asmx web service (J45-J60) over SOAP 1.1, through the library's own client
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
        ' with an item named, that item alone is fetched and becomes the new site's root
        Assert.Equal("true", Post("AddSite", copy.Take(3).Concat({"CopySiteItemName=About", "SiteName=Part", "CopySiteUrl=" & m_site.Url.TrimEnd("/"c),
                                                                  "CopySiteRemoteUsername=designer", "CopySiteRemotePassword=designer"}).ToArray()).InnerText)
        Dim part As XmlElement = Xml(SiteFile("Default.Part.pi"))
        Assert.Equal("Standard.PortalNewPage", part.SelectSingleNode("portalitem[@name='Part']/@inherits").Value)
        Assert.NotNull(part.SelectSingleNode("portalitem[@name='Part']/portalitem[@name='AboutText']"))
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

' J27, J28: the integrity report and the sites administration sources in the grids of Admin.SitesAdmin,
' opened by an admin, on a copy whose demo site file is damaged: a button carries an old setting name
' (ActionText for Message) and an item inherits a class that does not exist.
Public Class SitesAdminSite
    Inherits InstalledSite
    Public Sub New()
        MyBase.New(8205, Sub(root)
                             Dim demo As String = Path.Combine(root, "Sites", "Default.Demo.pi")
                             File.WriteAllText(demo, File.ReadAllText(demo).Replace(
                                 "<setting name=""Message"">Back to the home page</setting>", "<setting name=""ActionText"">Back to the home page</setting>").Replace(
                                 "<portalitem name=""AboutText""", "<portalitem name=""Broken"" inherits=""Modules.NoSuchClass"" order=""9"" state=""Active"" /><portalitem name=""AboutText"""))
                         End Sub)
    End Sub
End Class

Public Class SitesAdminTests
    Implements IClassFixture(Of SitesAdminSite)

    Private ReadOnly m_site As SitesAdminSite

    Public Sub New(ByVal site As SitesAdminSite)
        m_site = site
        m_site.NewVisitor()
        m_site.LogIn("designer", "designer")
    End Sub

    Private Function Open(ByVal page As String) As SiteServer.Answer
        Return m_site.Fetch("PortalSite.aspx?Site=Admin.SitesAdmin&Page=" & page)
    End Function

    ''' <summary>The n-th button with that caption clicked, with the given fields.</summary>
    Private Function Click(ByVal page As SiteServer.Answer, ByVal caption As String, Optional ByVal n As Integer = 0, Optional ByVal fields As String() = Nothing) As SiteServer.Answer
        Dim buttons As MatchCollection = Regex.Matches(page.Text, "name=""([^""]+)"" value=""" & caption & """")
        Return m_site.PostBack(page, False, New String() {buttons(n).Groups(1).Value & "=" & caption}.Concat(If(fields, New String() {})).ToArray())
    End Function

    ' J28: the sites of the Default domain (not its Domain entry), the file areas of the Admin domain, the
    ' status values and the items of the demo site are listed; a site's status, description, category and
    ' the default site are saved into Default.Sites (its title is not), a file area's title into Admin.Sites.
    <Fact>
    Public Sub J28_AdminListsAndSavesTheSitesOfADomain()
        Dim page As SiteServer.Answer = Open("Domains")
        Assert.Contains("[Edit] [Save] [Cancel] Demo Demo 0 Active Site True [Edit] Panes More Panes 0 Active Site False [Site]", DataTests.Plain(page))
        Assert.Contains("[Save] [Admin.Help] [HelpTopics] [Help Topics] [~/Help/]", DataTests.Plain(page))
        Assert.Contains("0 Active 1 Disabled 2 Unavailable 4 Protected 8 Hidden 25 Saveable", DataTests.Plain(page))
        Assert.Contains("About this site", DataTests.Plain(Open("Items")))

        page = Click(page, "Edit", 1)
        Dim boxes As String() = DataTests.Inputs(page)
        Dim isDefault As String = Regex.Match(page.Text, "type=""checkbox"" name=""([^""]+)""").Groups(1).Value
        page = Click(page, "Save", DataTests.InRow(page, "Save", boxes(1)), {boxes(1) & "=Renamed", boxes(2) & "=8", boxes(4) & "=Saved from the grid", boxes(5) & "=Tests", isDefault & "=on"})
        Assert.Contains("[Edit] [Save] [Cancel] Demo Demo 0 Active Site False [Edit] Panes More Panes 8 Hidden Saved from the grid Tests True", DataTests.Plain(page))
        Dim sites As String = m_site.ReadFile(Path.Combine("Sites", "Default.Sites"))
        Assert.Contains("DefaultSiteName=""Panes""", sites)
        Assert.Contains("<Site Status=""Hidden"" Name=""Panes"" Title=""More Panes"" Category=""Tests""", sites)
        Assert.Contains("<Description>Saved from the grid</Description>", sites)

        page = Click(page, "Save", DataTests.InRow(page, "Save", DataTests.Inputs(page)(2)), {DataTests.Inputs(page)(2) & "=Help pages"})
        Assert.Contains("[Admin.Help] [HelpTopics] [Help pages] [~/Help/]", DataTests.Plain(page))
        Assert.Contains("<SiteFileArea Name=""HelpTopics"" Title=""Help pages"" Path=""~/Help/""", m_site.ReadFile(Path.Combine("Sites", "Admin.Sites")))
    End Sub

    ' J27: the report counts each kind of item of the demo site, the upgrade the action pane's checker finds
    ' among them; only Fix problems moves the old setting to its current name, in the file. The item of
    ' no class is counted under its own kind and left as it is.
    <Fact>
    Public Sub J27_IntegrityReportPerTypeAndRepairFromThePage()
        Dim report As String = DataTests.Plain(Open("Integrity"))
        Assert.Contains("[Type] [Inherits] [Control] [Count] [Checked] [Oddities] [Warnings] [Upgrades] [Errors] [Fixes] Site Standard.PortalSite Cybetec.PortalPage 1 0 0 0 0 0 0 ", report)
        Assert.Matches("Action Button Modules.ActionButton Cybetec.PortalActionPane (\d+) \1 0 0 1 0 0 ", report)
        Assert.Contains(" Modules.NoSuchClass 1 0 0 0 0 0 0 ", report)
        Assert.Contains("ActionText", m_site.ReadFile(Path.Combine("Sites", "Default.Demo.pi")))

        Assert.Matches("Action Button Modules.ActionButton Cybetec.PortalActionPane (\d+) \1 0 0 1 0 0 ", DataTests.Plain(Click(Open("Integrity"), "Fix problems")))
        Dim demo As New XmlDocument()
        demo.LoadXml(m_site.ReadFile(Path.Combine("Sites", "Default.Demo.pi")))
        Assert.Equal("Back to the home page", demo.SelectSingleNode("//portalitem[@name='BackHome']/setting[@name='Message' and not(@culture)]").InnerText)
        Assert.Null(demo.SelectSingleNode("//setting[@name='ActionText']"))
        Assert.Equal("Modules.NoSuchClass", demo.SelectSingleNode("//portalitem[@name='Broken']/@inherits").Value)
        Assert.Matches("Action Button Modules.ActionButton Cybetec.PortalActionPane (\d+) \1 0 0 0 0 0 ", DataTests.Plain(Open("Integrity")))
    End Sub
End Class
