Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Cybetec
Imports Xunit

' The panes and endpoints of the Default.Panes site (chart, frame, realtime, remote desktop,
' layered image, trace, atlas/template/locator panes, option lists as script, generated styles, help).

Public Class PanesSite
    Inherits InstalledSite
    Public Sub New()
        MyBase.New(8197)
    End Sub
End Class

''' <summary>A copy of the web root with trace="true" in web.config's cybetec section.</summary>
Public Class TracingSite
    Inherits SiteServer
    Public Sub New()
        MyBase.New(8198, Nothing, Sub(root As String)
                                      Dim config As String = Path.Combine(root, "web.config")
                                      File.WriteAllText(config, File.ReadAllText(config).Replace("<cybetec ", "<cybetec trace=""true"" "))
                                  End Sub)
    End Sub
End Class

Public Class PaneTests
    Implements IClassFixture(Of PanesSite)

    Private ReadOnly m_site As PanesSite

    Public Sub New(ByVal site As PanesSite)
        m_site = site
        m_site.NewVisitor()
    End Sub

    Private Function Page(ByVal name As String) As SiteServer.Answer
        Return m_site.Fetch("PortalSite.aspx?Site=Default.Panes&Page=" & name)
    End Function

    Private Shared Function Button(ByVal page As SiteServer.Answer, ByVal text As String) As String
        Return Regex.Match(page.Text, "name=""([^""]+)"" value=""" & text & """").Groups(1).Value & "=" & text
    End Function

    ''' <summary>The settings pane of the Help page, opened on the item the button selects.</summary>
    Private Function OpenSettings(ByVal buttonText As String) As SiteServer.Answer
        Dim help As SiteServer.Answer = Page("Help")
        Return m_site.PostBack(help, False, Button(help, buttonText))
    End Function

    ' J32: the chart in the list pane over three fruit; its image has their values and colours.
    <Fact>
    Public Sub J32_ChartOfTheListsItemsIsDrawnWithTheirColours()
        Dim src As String = WebUtility.HtmlDecode(Regex.Match(Page("Chart").Text, "<img src=""(Controls/PortalChart\.aspx\?[^""]+)""").Groups(1).Value)
        Assert.Contains("t=bar", src)
        Assert.Contains("&n_0_0=30&l_0_0=Apples&c_0_0=Red", src)
        Assert.Contains("&n_0_1=20&l_0_1=Pears&c_0_1=9ACD32", src)
        Dim png As SiteServer.Answer = m_site.Fetch(src)
        Assert.Equal("image/png", png.ContentType)
        Using chart As New Bitmap(New MemoryStream(png.Bytes))
            Assert.Equal(New Size(300, 200), chart.Size)
            ' the first two of three bars, near the bottom
            Assert.Equal(Color.Red.ToArgb(), chart.GetPixel(55, 185).ToArgb())
            Assert.Equal(Color.FromArgb(&H9A, &HCD, &H32).ToArgb(), chart.GetPixel(150, 185).ToArgb())
        End Using
    End Sub

    ' J34: the frame with its scripted URL, name and border; its sizes go to PortalIFramePane.js.
    <Fact>
    Public Sub J34_FrameRendersItsScriptedUrlAndSizes()
        Dim text As String = Page("Frame").Text
        Assert.Matches("<IFRAME NAME=""aboutframe"" SRC=""PortalSite\.aspx\?Site=Default\.Panes&Page=Home&format=PageOnly&shown=" & Date.Now.Year & """ ID=""[^""]+_docframe"" FRAMEBORDER=""1"">", text)
        Assert.Contains("<script src=""Scripts/PortalIFramePane.js""", text)
        Assert.Contains("pifp_iframeheight[pifp_iframeheight.length]=""300px"";pifp_iframewidth[pifp_iframewidth.length]=""600px"";", text)
        Assert.Contains("function pifp_SizeFrames", m_site.Fetch("Scripts/PortalIFramePane.js").Text)
    End Sub

    ' J35: the polling script is included and polls the RealTimeData item, which is fresh on every request,
    ' for a guest and for an admin.
    <Fact>
    Public Sub J35_RealtimePanePollsItsDataItem()
        Dim text As String = Page("Realtime").Text
        Assert.Contains("<script src=""Scripts/PortalRealtimeDataPane.js""", text)
        Dim poll As Match = Regex.Match(text, "new RealTimePane\('[^']+',\s*'([^']+)',\s*'',\s*1000,\s*100,\s*3,")
        Assert.True(poll.Success)
        Dim url As New Uri(poll.Groups(1).Value)
        Assert.Equal("/PortalSite.aspx/Panes/ClockTime", url.AbsolutePath)
        Dim first As String = m_site.Fetch(url.PathAndQuery.TrimStart("/"c)).Text
        Threading.Thread.Sleep(20)
        Dim second As String = m_site.Fetch(url.PathAndQuery.TrimStart("/"c)).Text
        Assert.Contains("Server time ", first)
        Assert.DoesNotContain("<html", first)
        Assert.NotEqual(first, second)
        Assert.Contains("function RealTimePane", m_site.Fetch("Scripts/PortalRealtimeDataPane.js").Text)
        ' an admin's poll answers the content as well
        m_site.LogIn("designer", "designer")
        Assert.Contains("Server time ", m_site.Fetch(url.PathAndQuery.TrimStart("/"c)).Text)
    End Sub

    ' J36: the client gets the scripted host, port, user and resolution; what it posts runs the
    ' Disconnect or ConnectFailed action, and ErrorLoading without an action hides the pane.
    <Fact>
    Public Sub J36_RemoteDesktopPaneConnectsAndHandlesTheClientsEvents()
        m_site.LogIn("demo", "demo")
        Dim desktop As SiteServer.Answer = Page("RemoteDesktop")
        Assert.Contains("client.Server = 'ts.example.invalid';", desktop.Text)
        Assert.Contains("client.AdvancedSettings2.RDPPort = 3390;", desktop.Text)
        Assert.Contains("client.UserName = 'demo';", desktop.Text)
        Assert.Contains("var resolution = 4;", desktop.Text)
        Assert.Contains("client.Connect();", desktop.Text)
        Dim field As String = Regex.Match(desktop.Text, "_Event"" name=""([^""]+)""").Groups(1).Value

        Assert.Contains("Each page of this site shows", m_site.PostBack(desktop, False, field & "=Disconnect").Text)
        Assert.Matches("MenuActive""><span[^>]*>Others</span>", m_site.PostBack(desktop, False, field & "=Disconnect", field & "_ErrorMsg=No such host").Text)
        Dim hidden As String = m_site.PostBack(desktop, False, field & "=ErrorLoading").Text
        Assert.Matches("MenuActive""><span[^>]*>Remote Desktop</span>", hidden)
        Assert.DoesNotContain("ts.example.invalid", hidden)
    End Sub

    ' J37: an image layer (a file of the Pictures area) and a text layer, composed, with their map.
    <Fact>
    Public Sub J37_LayeredImageComposesItsLayers()
        Dim text As String = Page("Picture").Text
        Dim id As String = Regex.Match(text, "<img src=""PortalLayeredImagePaneData\.aspx\?id=([^""]+)"" usemap=""#map\d+""").Groups(1).Value
        Assert.NotEqual("", id)
        Assert.Contains("<area shape=""rect"" coords=""10,10,170,110"" alt=""Landscape""", text)
        Dim image As SiteServer.Answer = m_site.Fetch("PortalLayeredImagePaneData.aspx?id=" & id)
        Assert.Equal("image/png", image.ContentType)
        Using bmp As New Bitmap(New MemoryStream(image.Bytes))
            Assert.Equal(New Size(240, 120), bmp.Size)
            Assert.Equal(Color.SkyBlue.ToArgb(), bmp.GetPixel(20, 20).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(230, 115).ToArgb())
        End Using
        Dim map As String = m_site.Fetch("PortalLayeredImagePaneMap.aspx?id=" & id).Text
        Assert.StartsWith("<map name=""map", map)
        Assert.Contains("alt=""Greeting""", map)
    End Sub

    ' J39: the atlas lays out its children, the template pane shows the group view's body per
    ' group, the locator shows the current page's menu path, and AccessDenied.ascx its text.
    <Fact>
    Public Sub J39_AtlasTemplateLocatorAndAccessDeniedPanesRender()
        Dim others As String = Page("Others").Text
        Assert.Matches("(?s)<div id=""[^""]+_s_up"">\s*<table[^>]*>.*North.*South", others)
        Assert.Contains("Access denied: you may not see this part of the site.", others)
        Assert.Matches("<A href=""javascript:__Navigate\(true,'NavigateCtrl','Default.Panes','','[^']+'\);"">Others</A>", others)
        Dim chart As String = Page("Chart").Text
        Dim texts As New List(Of String)
        For Each m As Match In Regex.Matches(chart, "<font class=""text"">([^<]*)</font>")
            texts.Add(m.Groups(1).Value)
        Next
        Assert.Equal(New String() {"Basket Tree", "Apples: 30", "Pears: 20", "Basket Bush", "Berries: 10"}, texts.ToArray())
    End Sub

    ' J40: opening settings with actions caches the action types' list, which the page sends as
    ' script; a list that is not cached gives an empty answer.
    <Fact>
    Public Sub J40_CachedOptionListIsSentAsScript()
        Assert.Equal(0, m_site.Fetch("PortalValues_js.aspx?id=NoSuchList").Bytes.Length)
        m_site.LogIn("designer", "designer")
        Dim settings As SiteServer.Answer = OpenSettings("Settings of the remote desktop")
        Assert.Contains("Terminal Server", settings.Text)
        ' no topic file for this pane type, and designer is not in _WFDesigner: no help link
        Assert.DoesNotContain("help2.gif", settings.Text)
        Dim script As SiteServer.Answer = m_site.Fetch("PortalValues_js.aspx?id=ActionType")
        Assert.Equal("text/javascript", script.ContentType)
        Assert.StartsWith("// automatically generated data values" & vbCrLf & "var _data_ActionType={options:[", script.Text)
        Assert.Contains("{text:'Go to Site/Page',value:'goto'}", script.Text)
        Assert.EndsWith("document._data_ActionType = _data_ActionType;" & vbCrLf, script.Text)
    End Sub

    ' J41: a pane's border style is a PortalCSSPage; its CSS is made for the StyleID and the colours.
    <Fact>
    Public Sub J41_GeneratedStylesheetForTheStyleID()
        Dim text As String = Page("Styles").Text
        Dim link As Match = Regex.Match(text, "<link href=""(Styles/Standard/Panel\.aspx\?bg=%23E0F0FF&amp;line=Navy&amp;StyleID=(\d+)[^""]*)""")
        Assert.True(link.Success)
        Dim id As String = link.Groups(2).Value
        Assert.Contains("class=""panel_" & id & """", text)
        Dim css As SiteServer.Answer = m_site.Fetch(WebUtility.HtmlDecode(link.Groups(1).Value))
        Assert.StartsWith("text/css", css.ContentType)
        Assert.Contains("table.panel_" & id & " { border: 2px solid Navy;", css.Text)
        Assert.Contains("background: #E0F0FF;", css.Text)
        ' half way between Navy and #E0F0FF
        Assert.Contains("td.panel_" & id & "_head { background: #7078C0;", css.Text)
    End Sub

    ' J42: the settings of a pane whose type has a topic file get a help link; it opens the topic
    ' page of Admin.Help, which shows the topic file.
    <Fact>
    Public Sub J42_HelpLinkOpensTheTopicPage()
        m_site.LogIn("designer", "designer")
        Dim settings As SiteServer.Answer = OpenSettings("Settings of the clock")
        Assert.Contains("<img src=""Styles/Standard/Layout/Icons/Medium/OnWhite/help2.gif""", settings.Text)
        Dim url As String = Regex.Match(settings.Text, "window\.open\('/([^']+)','CybetecHelp'").Groups(1).Value
        Assert.StartsWith("PortalSite.aspx?Site=Admin.Help&Page=HelpTopic&format=PageOnly&__SELECTORS=", url)
        Dim topic As String = m_site.Fetch(url).Text
        Assert.Contains("Help topic: panetype.Modules.Realtime", topic)
        Assert.Contains("Realtime Data: A realtime pane fetches its RealTimeData item again and again", topic)
        Assert.Equal(200, m_site.Fetch("Styles/Standard/Layout/Icons/Medium/OnWhite/help2.gif").Status)
    End Sub
End Class

Public Class TraceTests
    Implements IClassFixture(Of TracingSite)

    Private ReadOnly m_site As TracingSite

    Public Sub New(ByVal site As TracingSite)
        m_site = site
    End Sub

    ' J38: the session's entries in the trace pane, the trace page and the grids over both trace
    ' repositories; an action's failure adds an error with its stack as detail.
    <Fact>
    Public Sub J38_SessionTraceInPanePageAndRepositories()
        m_site.Fetch("PortalSite.aspx?Site=Default.Panes&Page=Home")
        Dim trace As SiteServer.Answer = m_site.Fetch("PortalSite.aspx?Site=Default.Panes&Page=Trace")
        Assert.Contains("The session's trace entries:", trace.Text)
        Assert.Contains("<span>Request</span></td><td><span>&nbsp;</span></td><td><span>http://127.0.0.1:", trace.Text)
        Assert.Contains("Page=Home&nbsp;", trace.Text)
        Assert.Contains("<font class=""text"">Selector Change: Page</font>", trace.Text)

        Dim button As String = Regex.Match(trace.Text, "name=""([^""]+)"" value=""Set a value without a field""").Groups(1).Value
        m_site.PostBack(trace, False, button & "=Set a value without a field")
        Dim after As String = m_site.Fetch("PortalSite.aspx?Site=Default.Panes&Page=Trace").Text
        Assert.Contains("An error occured while setting the value &#39;&#39;.", after)
        Assert.Matches("<font class=""text"">Entry \d+: String +at Cybetec\.PortalData\+DataContext\.SetValue", after)

        Dim page As String = m_site.Fetch("PortalTrace.aspx").Text
        Assert.Matches("(?s)<h3>Session trace</h3>\s*<style>.*class=trace.*Page=Home&nbsp;.*Page=Trace&nbsp;", page)
    End Sub
End Class
