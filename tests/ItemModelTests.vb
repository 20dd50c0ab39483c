Imports System.Globalization
Imports System.IO
Imports System.Security.Principal
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting
Imports Cybetec
Imports Xunit

' The item model the jobs rest on (settings, cultures, children, roles, .pi repositories).
Public Class ItemModelTests

    ''' <summary>A request whose virtual paths map under root (Mono's SimpleWorkerRequest maps none by itself).</summary>
    Private Class RootedRequest
        Inherits SimpleWorkerRequest
        ''' <summary>
        ''' Physical root that MapPath joins virtual paths onto.
        ''' </summary>
        Private m_root As String
        Public Sub New(ByVal root As String)
            MyBase.New("/", root, "default.aspx", "", New StringWriter())
            m_root = root
        End Sub
        Public Overrides Function MapPath(ByVal virtualPath As String) As String
            ' Leading "~" and "/" are trimmed so Path.Combine does not treat the path as rooted;
            ' "~/Sites/Default.Domain.pi" maps to root/Sites/Default.Domain.pi.
            Return Path.Combine(m_root, virtualPath.TrimStart("~"c, "/"c))
        End Function
    End Class

    Private Shared Sub StartRequest(ByVal root As String, ByVal user As String, ByVal ParamArray roles() As String)
        ' HttpContext cannot be built outside a hosted application without a virtual path, so "/"
        ' is set once per AppDomain.
        If HttpRuntime.AppDomainAppVirtualPath Is Nothing Then AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HttpContext.Current = New HttpContext(New RootedRequest(root))
        ' The roles given here are what the IsAccessable, IsEditable and IsAdminable checks see.
        HttpContext.Current.User = New GenericPrincipal(New GenericIdentity(user), roles)
    End Sub

    Private Shared Function WithCulture(ByVal name As String, ByVal read As Func(Of String)) As String
        Dim previous As CultureInfo = Thread.CurrentThread.CurrentUICulture
        ' Settings are read by the current UI culture, not CurrentCulture.
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(name)
        Try
            Return read()
        Finally
            ' Restored in Finally so a failing read does not leave other tests in the wrong
            ' culture.
            Thread.CurrentThread.CurrentUICulture = previous
        End Try
    End Function

    ' A page reads its settings through its class and the class's class; its own value wins.
    <Fact>
    Public Sub SettingComesThroughTheInheritanceChainUnlessSetLocally()
        Dim baseClass As New PortalItemSimple()
        baseClass("Theme") = "Standard"
        baseClass("Title") = "Base"
        Dim pageClass As New PortalItemSimple()
        pageClass.InheritsFrom = baseClass
        pageClass("Title") = "Page"
        Dim page As New PortalItemSimple()
        page.InheritsFrom = pageClass

        Assert.Equal("Standard", page("Theme"))
        ' pageClass's own Title hides Base, while Theme falls through to baseClass.
        Assert.Equal("Page", page("Title"))
        page("Title") = "Home"
        Assert.Equal("Home", page("Title"))
        ' Setting page's Title writes to page only; its class keeps "Page".
        Assert.Equal("Page", pageClass("Title"))
        Assert.Equal("", page("Missing"))
        ' The indexer gives "" for a missing setting, Value returns the default passed, here
        ' Nothing.
        Assert.Null(page.Value("Missing", Nothing))
    End Sub

    ' A value stored for "fr" is read in fr-CA; other cultures get the culture-neutral value.
    <Fact>
    Public Sub CultureSpecificValueIsReadInItsCultureAndItsSubCultures()
        Dim item As New PortalItemSimple()
        item.ItemSettings.SetSetting("Title", "Welcome", CultureInfo.InvariantCulture)
        item.ItemSettings.SetSetting("Title", "Bienvenue", New CultureInfo("fr"))

        ' fr-CA has no value of its own and falls back to its parent culture fr.
        Assert.Equal("Bienvenue", WithCulture("fr-CA", Function() item("Title")))
        Assert.Equal("Welcome", WithCulture("de-DE", Function() item("Title")))
    End Sub

    ' Children lists only the requested states, sorted by ItemOrder.
    <Fact>
    Public Sub ChildrenAreFilteredByStateAndOrdered()
        Dim page As New PortalXMLItem(Nothing)
        For Each spec As String In New String() {"c:2", "a:0", "gone:1", "b:1"}
            Dim child As New PortalXMLItem(Nothing)
            child.ItemName = spec.Split(":"c)(0)
            child.ItemOrder = CInt(spec.Split(":"c)(1))
            ' Only this child is marked RemovedInherited, so the default Children() drops it while
            ' Children(All) keeps all four.
            If child.ItemName = "gone" Then child.ItemState = PortalItemState.RemovedInherited
            page.AttachChild(child)
        Next

        Dim names As New List(Of String)
        For Each child As IPortalItem In page.Children()
            names.Add(child.ItemName)
        Next
        Assert.Equal(New String() {"a", "b", "c"}, names.ToArray())
        Assert.Equal(4, page.Children(PortalItemState.All).Count)
        ' AttachChild sets the child's ItemParent to the page.
        Assert.Same(page, CType(page.Children()(0), IPortalItem).ItemParent)
    End Sub

    ' Roles set on a class (item(0..2) as in a .pi file) decide for the page and for a pane on it
    ' that has none of its own; an item with no role list anywhere grants nothing.
    <Fact>
    Public Sub RoleListsAreCheckedForTheCurrentUser()
        Dim pageClass As New PortalItemSimple()
        pageClass(IPortalItem.Roles.ROLE_ACCESS) = "everyone"
        pageClass(IPortalItem.Roles.ROLE_EDIT) = "editors;admin"
        pageClass(IPortalItem.Roles.ROLE_ADMIN) = "admin"
        Dim page As New PortalItemSimple()
        page.InheritsFrom = pageClass
        Dim pane As New PortalItemSimple()
        page.AttachChild(pane)

        ' anna is in editors; the pane has no roles and is checked against page's class, so edit
        ' passes and admin fails.
        StartRequest(Path.GetTempPath(), "anna", "editors")
        Assert.True(pane.IsAccessable)
        Assert.True(pane.IsEditable)
        Assert.False(pane.IsAdminable)

        StartRequest(Path.GetTempPath(), "bob")
        Assert.True(page.IsAccessable)
        Assert.False(page.IsEditable)
        ' An item with no class and no roles is refused even though "everyone" grants access
        ' elsewhere.
        Assert.False(New PortalItemSimple().IsAccessable)
    End Sub

    ' Default.Domain.pi is loaded, a password changed and a user with roles added, saved, and read back.
    <Fact>
    Public Sub PiRepositoryIsLoadedChangedSavedAndReadBack()
        Dim root As String = WebRoot.Copy()
        StartRequest(root, "admin", "admin")
        Dim previous As CultureInfo = Thread.CurrentThread.CurrentUICulture
        ' The invariant UI culture makes the changed settings culture-neutral values, which a
        ' reload reads whatever the machine's culture.
        Thread.CurrentThread.CurrentUICulture = CultureInfo.InvariantCulture
        Try
            Dim rep As IPortalItemRepository = New PortalItemRepositoryMemory()
            ' The relative path goes through RootedRequest.MapPath into the copied root; NoConnect
            ' loads without linking to inheritance parents.
            CType(rep, PortalItemRepositoryMemory).LoadItemsFromFile("Sites/Default.Domain.pi", Inheritance.NoConnect)
            Assert.Equal("Default.Domain", rep.Name)
            rep("DemoUser")("Password") = "secret"
            Dim guest As IPortalItem = rep("UserCollection").CreateChildItem("GuestUser")
            guest("UserName") = "guest"
            guest(IPortalItem.Roles.ROLE_ACCESS) = "everyone"
            ' One Save writes the whole file: the reload also has DemoUser's new password, set
            ' before the guest was created.
            guest.Save()

            Dim reread As IPortalItemRepository = New PortalItemRepositoryMemory()
            CType(reread, PortalItemRepositoryMemory).LoadItemsFromFile("Sites/Default.Domain.pi", Inheritance.NoConnect)
            Assert.Equal("secret", reread("DemoUser")("Password"))
            Assert.Equal("demo", reread("DemoUser")("UserName"))
            Assert.Equal("guest", reread("GuestUser")("UserName"))
            Assert.Equal("everyone", reread("GuestUser")(IPortalItem.Roles.ROLE_ACCESS))
            ' The reloaded GuestUser is attached under UserCollection again.
            Assert.Same(reread("UserCollection"), reread("GuestUser").ItemParent)
            Assert.Equal("Standard.DomainSite", reread("Domain").InheritsFromName)
        Finally
            Thread.CurrentThread.CurrentUICulture = previous
        End Try
    End Sub

End Class
