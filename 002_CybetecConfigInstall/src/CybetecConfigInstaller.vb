Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Collections
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Runs during setup: it reads three passwords and the WFROOT and SITEDIR paths from the install
''' context, makes a fresh random salt, and writes salted MD5 hashes into web.config and
''' sites\Default.Domain.pi under the site folder. Install works out that folder, then edits each
''' XML file in turn, using one salt for all three hashes and storing it in web.config. MD5 hashes
''' the text's UTF-16 bytes and MD5String Base64-encodes that digest. Any failure is shown and
''' rethrown as InstallException, so setup fails.
''' </summary>
<RunInstaller(True)> _
Public Class CybetecConfigInstaller
    Inherits System.Configuration.Install.Installer

    Public Sub New()
        MyBase.New()

    End Sub

#Region "Custom Install and Uninstall Methods"
#Region "Install Method"
    Public Overrides Sub Install(ByVal stateserver As System.Collections.IDictionary)
        MyBase.Install(stateserver)
        Try

            Dim admin_pw As String = Me.Context.Parameters("SUPERADMINPW")
            Dim designer_pw As String = Me.Context.Parameters("DESIGNERPW")
            Dim demouser_pw As String = Me.Context.Parameters("DEMOUSERPW")
            Dim wfroot As String = Me.Context.Parameters("WFROOT")
            Dim sitedir As String = Me.Context.Parameters("SITEDIR")

            ' With WFROOT "C:\web\" and SITEDIR "site1", localpath becomes "C:\web\site1\";
            ' without SITEDIR, WFROOT is used as given, so it must already end in a backslash.
            Dim localpath As String = wfroot ' wfp webroot

            If Not String.IsNullOrEmpty(sitedir) Then
                localpath = localpath.TrimEnd("\"c) & "\" & sitedir.TrimEnd("\"c) & "\" 'append sitedir to webroot path
            End If


            ' The GUID's 16 bytes encode to a 24-character Base64 salt.
            Dim salt As System.Guid = Guid.NewGuid()
            Dim saltstring As String = Base64Encode(salt.ToByteArray)

            'insert new salt and salted superadmin password into web.config
            Dim target = localpath & "web.config"
            Dim doc As New System.Xml.XmlDocument
            Dim nsmgr As New System.Xml.XmlNamespaceManager(doc.NameTable)
            ' The XPath needs a prefix bound to this namespace; if the cybetec element isn't
            ' found, web.config is left unsaved and no error is raised.
            nsmgr.AddNamespace("msdnc", "http://schemas.microsoft.com/.NetConfiguration/v2.0")
            Dim n As System.Xml.XmlElement

            doc.Load(target)

            n = CType(doc.SelectSingleNode("msdnc:configuration/msdnc:system.web/msdnc:cybetec", nsmgr), System.Xml.XmlElement)
            If Not n Is Nothing Then
                n.SetAttribute("password-salt", saltstring)
                ' The salt goes in front of the password before hashing.
                n.SetAttribute("superadmin-password", MD5String(saltstring & admin_pw))

                doc.Save(target)
            End If

            'insert salts and salted passwords into Default.Domain.pi
            target = localpath & "sites\Default.Domain.pi"
            doc = New System.Xml.XmlDocument
            doc.Load(target)
            ' This file is queried without a namespace; a missing user node is skipped, but the
            ' file is still saved.
            n = CType(doc.SelectSingleNode("portalitems/portalitem[@name=""Domain""]/portalitem[@name=""UserConfig""]/portalitem[@name=""UserCollection""]" & _
                        "/portalitem[@name=""AdminUser""]/setting[@name=""Password""]"), System.Xml.XmlElement)
            If Not n Is Nothing Then
                n.InnerText = MD5String(saltstring & designer_pw)
            End If

            n = CType(doc.SelectSingleNode("portalitems/portalitem[@name=""Domain""]/portalitem[@name=""UserConfig""]/portalitem[@name=""UserCollection""]" & _
                        "/portalitem[@name=""DemoUser""]/setting[@name=""Password""]"), System.Xml.XmlElement)
            If Not n Is Nothing Then
                n.InnerText = MD5String(saltstring & demouser_pw)
            End If
            doc.Save(target)

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Wrapping the error in InstallException makes the installer treat the step as failed.
            Throw New InstallException("Passwords could not be updated.", ex)
        End Try

    End Sub

#End Region

    Public Function MD5(ByVal value As String) As Byte()

        Dim algo As New MD5CryptoServiceProvider
        ' UnicodeEncoding gives UTF-16 little-endian bytes, so any password check must hash the
        ' same way.
        Return algo.ComputeHash(New UnicodeEncoding().GetBytes(value))

    End Function

    Public Function MD5String(ByVal value As String) As String

        Return Base64Encode(MD5(value))

    End Function

    Public Function Base64Encode(ByVal value As Byte()) As String

        Return Convert.ToBase64String(value)

    End Function

#End Region

End Class
