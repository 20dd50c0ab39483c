Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

' The portal as the README starts it (scripts/site: fastcgi-mono-server4 behind nginx), served
' from a copy of the shipped web root, since the site writes into its data files.

''' <summary>The site started by scripts/site on a copy of the web root, stopped at the end.</summary>
Public MustInherit Class SiteServer
    Implements IDisposable

    Public ReadOnly Url As String
    ''' <summary>The copy of the web root; its run folder (logs, mail) is Root &amp; ".run".</summary>
    Public ReadOnly Root As String
    Private ReadOnly m_port As Integer
    Private m_cookies As New CookieContainer()

    ''' <summary>prepare, if given, runs on the copy of the web root before the site starts.</summary>
    Protected Sub New(ByVal port As Integer, ByVal leaveOut As String, Optional ByVal prepare As Action(Of String) = Nothing)
        ' TEST_PORT_OFFSET moves every test site, so that two checkouts can run their tests at once
        port += CInt(Val(Environment.GetEnvironmentVariable("TEST_PORT_OFFSET")))
        m_port = port
        Root = Path.Combine(Path.GetTempPath(), "cybetec-site-" & Guid.NewGuid().ToString("N"))
        CopyTree(WebRoot.Shipped, Root)
        If leaveOut IsNot Nothing Then File.Delete(Path.Combine(Root, leaveOut))
        If prepare IsNot Nothing Then prepare(Root)
        Url = "http://127.0.0.1:" & port & "/"
        Site("start")
    End Sub

    Private Shared Sub CopyTree(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each f As String In Directory.GetFiles(source)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        For Each d As String In Directory.GetDirectories(source)
            ' obj/ is build output; the link sites -> Sites is the same folder
            If Path.GetFileName(d) <> "obj" AndAlso (New DirectoryInfo(d).Attributes And FileAttributes.ReparsePoint) = 0 Then
                CopyTree(d, Path.Combine(target, Path.GetFileName(d)))
            End If
        Next
    End Sub

    Private Sub Site(ByVal command As String)
        Dim top As String = Path.GetDirectoryName(Path.GetDirectoryName(WebRoot.Shipped))
        Dim start As New ProcessStartInfo("bash", """" & Path.Combine(top, "scripts", "site") & """ " & command)
        start.UseShellExecute = False
        start.EnvironmentVariables("SITE_ROOT") = Root
        start.EnvironmentVariables("SITE_PORT") = m_port.ToString()
        start.EnvironmentVariables("FCGI_PORT") = (m_port + 1000).ToString()
        start.EnvironmentVariables("SITE_RUN") = Root & ".run"
        Process.Start(start).WaitForExit()
    End Sub

    ''' <summary>Later requests come from a browser without the cookies of the earlier ones.</summary>
    Public Sub NewVisitor()
        m_cookies = New CookieContainer()
    End Sub

    ''' <summary>A file of the served copy of the web root, as the site has written it.</summary>
    Public Function ReadFile(ByVal relativePath As String) As String
        Return File.ReadAllText(Path.Combine(Root, relativePath))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Site("stop")
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>One answer of the site.</summary>
    Public Class Answer
        Public Status As Integer
        Public ContentType As String
        Public Bytes As Byte()
        Public Headers As WebHeaderCollection
        Public ReadOnly Property Text As String
            Get
                Return System.Text.Encoding.UTF8.GetString(Bytes)
            End Get
        End Property
    End Class

    ''' <summary>GET, or POST of the form fields; async as the page's script sends an UpdatePanel postback;
    ''' with upload (field, file name, text) the fields and the file as multipart/form-data.</summary>
    Public Function Fetch(ByVal path As String, Optional ByVal form As Dictionary(Of String, String) = Nothing, Optional ByVal async As Boolean = False,
                          Optional ByVal upload As Tuple(Of String, String, String) = Nothing) As Answer
        Dim request As HttpWebRequest = CType(WebRequest.Create(Url & path), HttpWebRequest)
        request.CookieContainer = m_cookies
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            If async Then request.Headers("X-MicrosoftAjax") = "Delta=true"
            Dim body As New List(Of String)
            For Each field As KeyValuePair(Of String, String) In form
                body.Add(Uri.EscapeDataString(field.Key) & "=" & Uri.EscapeDataString(field.Value))
            Next
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(String.Join("&", body))
            If upload IsNot Nothing Then
                request.ContentType = "multipart/form-data; boundary=BOUNDARY"
                Dim part As String = "--BOUNDARY" & vbCrLf & "Content-Disposition: form-data; name=""{0}""{1}" & vbCrLf & vbCrLf & "{2}" & vbCrLf
                Dim parts As New System.Text.StringBuilder()
                For Each field As KeyValuePair(Of String, String) In form
                    parts.AppendFormat(part, field.Key, "", field.Value)
                Next
                parts.AppendFormat(part, upload.Item1, "; filename=""" & upload.Item2 & """", upload.Item3).Append("--BOUNDARY--" & vbCrLf)
                data = System.Text.Encoding.UTF8.GetBytes(parts.ToString())
            End If
            Using stream As Stream = request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using response
            Dim content As New MemoryStream()
            response.GetResponseStream().CopyTo(content)
            Return New Answer With {.Status = CInt(response.StatusCode), .ContentType = response.ContentType, .Bytes = content.ToArray(), .Headers = response.Headers}
        End Using
    End Function

    ''' <summary>The page's form posted back: its hidden fields plus the given ones.</summary>
    ''' <summary>The name of the page's form field whose name ends in "$" and id.</summary>
    Public Shared Function Field(ByVal page As Answer, ByVal id As String) As String
        Return Regex.Match(page.Text, "name=""([^""]*\$" & id & ")""").Groups(1).Value
    End Function

    ''' <summary>The form as a browser sends it: its text boxes and ticked check boxes, then the given fields.</summary>
    Public Function SendForm(ByVal page As Answer, ByVal async As Boolean, ByVal ParamArray fields As String()) As Answer
        Dim form As New List(Of String)
        For Each input As Match In Regex.Matches(page.Text, "<input[^>]*type=""(text|checkbox)""[^>]*>")
            Dim name As String = WebUtility.HtmlDecode(Regex.Match(input.Value, "name=""([^""]*)""").Groups(1).Value)
            If input.Groups(1).Value = "text" Then
                form.Add(name & "=" & WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value))
            ElseIf input.Value.Contains("checked=") Then
                form.Add(name & "=on")
            End If
        Next
        form.AddRange(fields)
        Return PostBack(page, async, form.ToArray())
    End Function

    Public Function PostBack(ByVal page As Answer, ByVal async As Boolean, ByVal ParamArray fields As String()) As Answer
        Return PostBackTo("PortalSite.aspx", page, async, Nothing, fields)
    End Function

    ''' <summary>The same to the page at path, with an upload as Fetch takes it.</summary>
    Public Function PostBackTo(ByVal path As String, ByVal page As Answer, ByVal async As Boolean, ByVal upload As Tuple(Of String, String, String), ByVal ParamArray fields As String()) As Answer
        Dim form As New Dictionary(Of String, String)
        ' a browser posts the checked radio buttons too (event validation refuses a group without a value)
        For Each input As Match In Regex.Matches(page.Text, "<input[^>]*type=""(hidden|radio)""[^>]*>")
            If input.Groups(1).Value = "radio" AndAlso Not input.Value.Contains("checked=") Then Continue For
            Dim name As Match = Regex.Match(input.Value, "name=""([^""]*)""")
            Dim value As Match = Regex.Match(input.Value, "value=""([^""]*)""")
            form(WebUtility.HtmlDecode(name.Groups(1).Value)) = WebUtility.HtmlDecode(value.Groups(1).Value)
        Next
        For Each field As String In fields
            form(field.Substring(0, field.IndexOf("="c))) = field.Substring(field.IndexOf("="c) + 1)
        Next
        Return Fetch(path, form, async, upload)
    End Function
End Class

Public Class DemoSite
    Inherits SiteServer
    Public Sub New()
        MyBase.New(8187, Nothing)
    End Sub
End Class

Public Class SiteWithoutStyles
    Inherits SiteServer
    Public Sub New()
        MyBase.New(8188, Path.Combine("Styles", "Styles.xml"))
    End Sub
End Class

Public Class SiteTests
    Implements IClassFixture(Of DemoSite)

    Private ReadOnly m_site As DemoSite

    Public Sub New(ByVal site As DemoSite)
        m_site = site
    End Sub

    ''' <summary>The fields the menu's __Navigate call sets for the menu entry with that title.</summary>
    Private Shared Function NavigateTo(ByVal page As SiteServer.Answer, ByVal title As String) As String()
        Dim link As Match = Regex.Match(page.Text, "__Navigate\(true,&#39;NavigateCtrl&#39;,&#39;([^&]*)&#39;,&#39;&#39;,&#39;([^&]*)&#39;\);"">" & title & "<")
        Assert.True(link.Success, "no menu entry " & title)
        Return New String() {"__EVENTTARGET=NavigateCtrl$ASYNC", "NavigateCtrl=Navigate", "NavigateCtrl_Site=" & link.Groups(1).Value, "NavigateCtrl_Path=" & link.Groups(2).Value}
    End Function

    ' J1: by query, by path info (nginx passes PATH_INFO), and the default site of the Default domain, also
    ' by a path that names the site alone.
    <Fact>
    Public Sub J1_SitePageRendersFrameMenuAndPanes()
        For Each path As String In New String() {"PortalSite.aspx?Site=Default.Demo&Page=About", "PortalSite.aspx/Default.Demo/About"}
            Dim page As SiteServer.Answer = m_site.Fetch(path)
            Assert.Equal(200, page.Status)
            Assert.Contains("About this site", page.Text)
            Assert.Contains(">Home</span>", page.Text)
            Assert.Contains("Styles/Standard/Standard.css", page.Text)
        Next
        For Each path As String In New String() {"PortalSite.aspx", "PortalSite.aspx/Default.Demo"}
            Dim start As SiteServer.Answer = m_site.Fetch(path)
            Assert.Contains("Cybetec Demo", start.Text)
            Assert.Contains("This is the demo site of the Cybetec portal.", start.Text)
        Next
    End Sub

    ' J2: the page alone, without the site's frame; one pane's content alone.
    <Fact>
    Public Sub J2_PageOnlyAndOnePaneContent()
        Dim page As SiteServer.Answer = m_site.Fetch("PortalSite.aspx?Site=Default.Demo&Page=About&format=PageOnly")
        Assert.Contains("About this site", page.Text)
        Assert.DoesNotContain("MenuClickable", page.Text)
        Dim pane As String = m_site.Fetch("PortalSite.aspx/Default.Demo/Welcome?format=Content").Text
        Assert.StartsWith("<table", pane.TrimStart())
        Assert.Contains("This is the demo site of the Cybetec portal.", pane)
        Assert.DoesNotContain("<html", pane)
    End Sub

    ' J3: the page as an XML document.
    <Fact>
    Public Sub J3_PageAsXml()
        Dim answer As SiteServer.Answer = m_site.Fetch("PortalSite.aspx?Site=Default.Demo&Page=Home&format=XML")
        Assert.StartsWith("text/xml", answer.ContentType)
        Dim doc As New System.Xml.XmlDocument()
        doc.LoadXml(answer.Text.TrimStart(ChrW(&HFEFF)))
        Assert.NotNull(doc.DocumentElement)
    End Sub

    ' J7: the credits form and its 640x400 image.
    <Fact>
    Public Sub J7_CreditsPageAndImage()
        Dim page As String = m_site.Fetch("PortalSite.aspx?aftercube=1").Text
        Assert.Contains("src=""PortalSite.aspx?aftercubei=1&xc=0&yc=0&s=200""", page)
        Dim image As SiteServer.Answer = m_site.Fetch("PortalSite.aspx?aftercubei=1&xc=0&yc=0&s=200")
        Assert.Equal("image/png", image.ContentType)
        Assert.Equal(640, image.Bytes(18) * 256 + image.Bytes(19))
        Assert.Equal(400, image.Bytes(22) * 256 + image.Bytes(23))
    End Sub

    ' J8: the Deutsch button's action sets the Culture selector; the German values stay on the next postback.
    <Fact>
    Public Sub J8_CultureSelectorSwitchesSettingValues()
        Dim home As SiteServer.Answer = m_site.Fetch("PortalSite.aspx?Site=Default.Demo&Page=Home")
        Assert.Contains("Welcome", home.Text)
        Dim button As String = Regex.Match(home.Text, "name=""([^""]+)"" value=""Deutsch""").Groups(1).Value
        Dim german As SiteServer.Answer = m_site.PostBack(home, False, button & "=Deutsch")
        Assert.Contains("Willkommen", german.Text)
        Assert.Contains(">Info</span>", german.Text)
        Dim about As SiteServer.Answer = m_site.PostBack(german, False, NavigateTo(german, "Info"))
        Assert.Contains(ChrW(&HDC) & "ber diese Seite", about.Text)
    End Sub

    ' J9: a menu click as the page's script sends it (an UpdatePanel postback) brings the other page.
    <Fact>
    Public Sub J9_MenuClickLoadsTheOtherPage()
        Dim home As SiteServer.Answer = m_site.Fetch("PortalSite.aspx?Site=Default.Demo&Page=Home")
        Dim delta As String = m_site.PostBack(home, True, NavigateTo(home, "About").Concat({"PageScriptManager=PageScriptManager|NavigateCtrl$ASYNC", "__ASYNCPOST=true"}).ToArray()).Text
        Assert.Contains("|updatePanel|", delta)
        Assert.Contains("About this site", delta)
        Assert.DoesNotContain("This is the demo site", delta)
        Assert.Contains(">Home</span>", delta)
    End Sub

    ' J10: an unknown site shows the error page of Admin.Errors; in the Admin domain it is an error.
    <Fact>
    Public Sub J10_UnknownSiteShowsTheErrorsPage()
        Dim page As SiteServer.Answer = m_site.Fetch("PortalSite.aspx?Site=Default.Nosuch")
        Assert.Equal(200, page.Status)
        Assert.Contains("The site 'Default.Nosuch' does not exist (SiteNotFound).", page.Text)
        Dim admin As SiteServer.Answer = m_site.Fetch("PortalSite.aspx?Site=Admin.Nosuch")
        Assert.Equal(500, admin.Status)
        Assert.Contains("An error occured involving an Admin Site", admin.Text)
    End Sub
End Class

Public Class SiteWithoutStylesTests
    Implements IClassFixture(Of SiteWithoutStyles)

    Private ReadOnly m_site As SiteWithoutStyles

    Public Sub New(ByVal site As SiteWithoutStyles)
        m_site = site
    End Sub

    ' Every page load needs Styles/Styles.xml.
    <Fact>
    Public Sub MissingStylesFileFailsThePage()
        Dim page As SiteServer.Answer = m_site.Fetch("PortalSite.aspx")
        Assert.Equal(500, page.Status)
        Assert.Contains("Missing styles file", page.Text)
    End Sub
End Class
