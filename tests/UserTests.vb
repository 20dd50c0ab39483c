Imports System.Configuration.Install
Imports System.IO
Imports System.Security.Principal
Imports System.Text.RegularExpressions
Imports System.Web
Imports Cybetec
Imports Xunit

' Sign-in, sign-out, identity and roles, on a copy of the web root whose passwords the
' installer has set (superadmin "super", AdminUser "designer", DemoUser "demo").

Public Class InstalledSite
    Inherits SiteServer
    Public Sub New()
        Me.New(8189)
    End Sub

    ''' <summary>Each test class that signs in starts its own copy on its own port; prepare, if given,
    ''' runs on the copy after the installer.</summary>
    Protected Sub New(ByVal port As Integer, Optional ByVal prepare As Action(Of String) = Nothing)
        MyBase.New(port, Nothing, Sub(root)
                                      Install(root)
                                      If prepare IsNot Nothing Then prepare(root)
                                  End Sub)
    End Sub

    ''' <summary>The login pane of the demo site's Login page, filled in and sent; the answer to the post.</summary>
    Public Function LogIn(ByVal user As String, ByVal password As String) As Answer
        Dim page As Answer = Fetch("PortalSite.aspx?Site=Default.Demo&Page=Login")
        Return PostBack(page, False, Field(page, "UserNameTextBox") & "=" & user, Field(page, "PasswordTextBox") & "=" & password,
                        Field(page, "LoginButtonLinkButton") & "=Log in")
    End Function

    Private Shared Sub Install(ByVal root As String)
        ' the installer writes sites\Default.Domain.pi: the link the shipped web root has too
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start("ln", "-s Sites """ & Path.Combine(root, "sites") & """").WaitForExit()
        End If
        Dim installer As New Cybetec.ConfigInstall.CybetecConfigInstaller()
        installer.Context = New InstallContext()
        installer.Context.Parameters("SUPERADMINPW") = "super"
        installer.Context.Parameters("DESIGNERPW") = "designer"
        installer.Context.Parameters("DEMOUSERPW") = "demo"
        installer.Context.Parameters("WFROOT") = root & "/"
        installer.Install(New Hashtable())
    End Sub
End Class

Public Class UserTests
    Implements IClassFixture(Of InstalledSite)

    Private Const LoginPage As String = "PortalSite.aspx?Site=Default.Demo&Page=Login"
    Private Const AdminPane As String = "Only administrators see this pane."
    Private Const Refused As String = "The user name or the password was not right."
    Private ReadOnly m_site As InstalledSite

    Public Sub New(ByVal site As InstalledSite)
        m_site = site
        m_site.NewVisitor()
    End Sub

    ' J11: a wrong password and an empty name run the pane's LoginFailed action (the LoginHelp page); the
    ' right one signs in, and the next request keeps the identity (J13) without the admin role.
    <Fact>
    Public Sub J11_DemoUserSignsInAndAWrongPasswordIsRefused()
        Assert.Contains(Refused, m_site.LogIn("demo", "wrong").Text)
        Assert.Contains(Refused, m_site.LogIn("", "").Text)
        Assert.Contains("You are not currently logged in.", m_site.Fetch(LoginPage).Text)

        ' the answer to the sign-in already shows the Login page as the signed-in user sees it
        Dim answer As String = m_site.LogIn("demo", "demo").Text
        Assert.DoesNotContain(Refused, answer)
        Assert.Contains("You are currently logged in.", answer)
        Dim page As String = m_site.Fetch(LoginPage).Text
        Assert.Contains("You are currently logged in.", page)
        Assert.DoesNotContain(AdminPane, page)
    End Sub

    ' J13: the roles come from the domain's RoleConfig/UserRoleConfig items: "designer" has the role admin.
    <Fact>
    Public Sub J13_AdminPaneIsShownToTheAdminUserOnly()
        Assert.DoesNotContain(AdminPane, m_site.Fetch(LoginPage).Text)
        m_site.LogIn("designer", "designer")
        Assert.Contains(AdminPane, m_site.Fetch(LoginPage).Text)
    End Sub

    ' superadmin signs in with the password the installer wrote into web.config.
    <Fact>
    Public Sub SuperadminSignsInWithTheInstalledPassword()
        Assert.Contains(Refused, m_site.LogIn("superadmin", "designer").Text)
        m_site.LogIn("superadmin", "super")
        Assert.Contains(AdminPane, m_site.Fetch(LoginPage).Text)
    End Sub

    ' J12: the logout action clears the sign-in; the next request is a guest's.
    <Fact>
    Public Sub J12_LogoutEndsTheSignIn()
        m_site.LogIn("designer", "designer")
        Dim page As SiteServer.Answer = m_site.Fetch(LoginPage)
        Dim button As String = Regex.Match(page.Text, "name=""([^""]+)"" value=""Log out""").Groups(1).Value
        m_site.PostBack(page, False, button & "=Log out")
        Dim after As String = m_site.Fetch(LoginPage).Text
        Assert.Contains("You are not currently logged in.", after)
        Assert.DoesNotContain(AdminPane, after)
    End Sub

    ' J14: the sign-in page of Admin.SitesAdmin opens the domain's AuthConfig item in a settings pane,
    ' which lists the fields of PortalDomainAuthConfigPane; its Save writes the item into the domain's
    ' file and answers the page.
    <Fact>
    Public Sub J14_AdminOpensAndSavesTheSignInConfiguration()
        m_site.LogIn("designer", "designer")
        Dim page As SiteServer.Answer = m_site.Fetch("PortalSite.aspx?Site=Admin.SitesAdmin&Page=SignIn")
        Dim button As String = Regex.Match(page.Text, "name=""([^""]+)"" value=""Sign-in lookup""").Groups(1).Value
        Dim settings As SiteServer.Answer = m_site.PostBack(page, False, button & "=Sign-in lookup")
        Assert.Contains("AuthConfig", settings.Text)
        Assert.Contains("Use Windows Client Identity", settings.Text)
        Assert.Contains("Starting Identity", settings.Text)

        ' as the browser posts it (async), the answer names only panels on the page and closes the pane
        Dim delta As SiteServer.Answer = m_site.SendForm(settings, True, AdminTests.AsyncPost(AdminTests.Button(settings, "Save")))
        Assert.Empty(AdminTests.MissingPanels(settings, delta))
        Assert.DoesNotContain("Starting Identity", delta.Text)

        Dim saved As SiteServer.Answer = m_site.SendForm(settings, False, SiteServer.Field(settings, "wTitle\$c") & "=Sign-in lookup",
                                                         AdminTests.Button(settings, "Save"))
        Assert.Equal(200, saved.Status)
        Assert.Contains("value=""Sign-in lookup""", saved.Text)
        Assert.DoesNotContain("Starting Identity", saved.Text)
        Assert.Matches("name=""AuthConfig""[^>]*>(\s*<setting [^>]*>[^<]*</setting>)*?\s*<setting name=""Title"">Sign-in lookup</setting>",
                       m_site.ReadFile("Sites/Default.Domain.pi"))
    End Sub
End Class

Public Class RoleRuleTests

    Private Shared Sub SignedIn(ByVal identity As String, ByVal ParamArray roles() As String)
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(TextWriter.Null))
        HttpContext.Current.User = New GenericPrincipal(New GenericIdentity(identity), roles)
    End Sub

    ' The role words of PortalUser.IsInRoles: user, guest, everyone, owner (the item's "owner"
    ' setting, read once), the identity's own name and a named role, in ";" lists.
    <Fact>
    Public Sub IsInRolesKnowsUserGuestEveryoneOwnerAndNamedRoles()
        Dim item As New PortalItemSimple()
        item("owner") = "demo"

        SignedIn("demo", "member")
        Assert.True(PortalUser.IsInRoles("user", item))
        Assert.False(PortalUser.IsInRoles("guest", item))
        Assert.True(PortalUser.IsInRoles("everyone", item))
        Assert.True(PortalUser.IsInRoles("admin; member", item))
        Assert.False(PortalUser.IsInRoles("admin", item))
        Assert.True(PortalUser.IsInRoles("DEMO", item))
        Assert.True(PortalUser.IsInRoles("owner", item))
        item("owner") = "owner"
        Assert.False(PortalUser.IsInRoles("owner", item))

        SignedIn("", New String() {})
        Assert.True(PortalUser.IsInRoles("guest", item))
        Assert.False(PortalUser.IsInRoles("user", item))
        SignedIn("Guest", "guest")
        Assert.False(PortalUser.IsInRoles("user", item))
    End Sub
End Class
