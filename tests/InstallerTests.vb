Imports System.Configuration.Install
Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' Runs the installer as an installer host would and checks web.config and Default.Domain.pi in a
''' fresh web root copy, so the shared tree is left untouched.
''' </summary>
Public Class InstallerTests

    ' The installer host's part: parameters into a new InstallContext, then Install, on a copy of the web root.
    <Fact>
    Public Sub InstallWritesSaltAndPasswordsIntoTheWebRootCopy()
        Dim root As String = WebRoot.Copy()
        Dim installer As New Cybetec.ConfigInstall.CybetecConfigInstaller()
        installer.Context = New InstallContext()
        installer.Context.Parameters("SUPERADMINPW") = "super"
        installer.Context.Parameters("DESIGNERPW") = "designer"
        installer.Context.Parameters("DEMOUSERPW") = "demo"
        ' WFROOT is given with a trailing "/".
        installer.Context.Parameters("WFROOT") = root & "/"
        installer.Install(New Hashtable())

        Dim config As New XmlDocument()
        config.Load(Path.Combine(root, "web.config"))
        Dim ns As New XmlNamespaceManager(config.NameTable)
        ' web.config's elements are in this default namespace, so the XPath needs a prefix for
        ' every step.
        ns.AddNamespace("c", "http://schemas.microsoft.com/.NetConfiguration/v2.0")
        Dim section As XmlElement = config.SelectSingleNode("c:configuration/c:system.web/c:cybetec", ns)
        Dim salt As String = section.GetAttribute("password-salt")
        Assert.NotEqual("", salt)
        ' Each stored password is the hash of the salt followed by the plain password.
        Assert.Equal(Hash(salt & "super"), section.GetAttribute("superadmin-password"))

        Dim users As New XmlDocument()
        users.Load(Path.Combine(root, "Sites", "Default.Domain.pi"))
        Dim xpath As String = "portalitems/portalitem[@name='Domain']/portalitem[@name='UserConfig']/portalitem[@name='UserCollection']/portalitem[@name='{0}']/setting[@name='Password']"
        Assert.Equal(Hash(salt & "designer"), users.SelectSingleNode(String.Format(xpath, "AdminUser")).InnerText)
        Assert.Equal(Hash(salt & "demo"), users.SelectSingleNode(String.Format(xpath, "DemoUser")).InnerText)
    End Sub

    Private Shared Function Hash(ByVal text As String) As String
        Dim md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
        ' MD5 over the UTF-16LE bytes of the text (Encoding.Unicode), Base64-encoded, so "ab"
        ' hashes four bytes.
        Return Convert.ToBase64String(md5.ComputeHash(System.Text.Encoding.Unicode.GetBytes(text)))
    End Function
End Class
