Imports System.Drawing
Imports System.IO
Imports System.Security.Principal
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Xml
Imports Cybetec
Imports Xunit

' The layered image pane (J37), thumbnails (J5), the Google sitemap (J4) and the chart page (J32).
Public Class LayeredImageTests

    ''' <summary>A request to the site's application at a copy of the web root, with a session and an anonymous user.</summary>
    Private Shared Function StartRequest(ByVal page As String, ByVal query As String) As HttpContext
        Dim root As String = WebRoot.Copy()
        ' The application's physical path becomes the fresh copy, ending in a separator so paths
        ' under it join correctly.
        AppDomain.CurrentDomain.SetData(".appPath", root & Path.DirectorySeparatorChar)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim ctx As New HttpContext(New Hosting.SimpleWorkerRequest(page, query, New StringWriter()))
        ' Gives the context an in-process session state with a timeout of 20.
        SessionStateUtility.AddHttpSessionStateToContext(ctx, New HttpSessionStateContainer("s", New SessionStateItemCollection(), _
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        ' Empty user name and no roles make the request anonymous.
        ctx.User = New GenericPrincipal(New GenericIdentity(""), New String() {})
        HttpContext.Current = ctx
        Return ctx
    End Function

    Private Shared Function AddChild(ByVal rep As IPortalItemRepository, ByVal parent As IPortalItem, ByVal name As String) As IPortalItem
        Dim child As IPortalItem = rep.CreateItem(name)
        parent.AttachChild(child)
        Return child
    End Function

    Private Shared Function AddTextLayer(ByVal rep As IPortalItemRepository, ByVal pane As IPortalItem, ByVal name As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) As IPortalItem
        Dim layer As IPortalItem = AddChild(rep, pane, name)
        layer.ItemPaneClass = "Cybetec.PortalLayeredImageTextLayer"
        ' Position and size are in image pixels; the map area's corners come out as (PosX, PosY)
        ' and (PosX+Width, PosY+Height).
        layer.ItemSettings.SetSetting("PosX", x)
        layer.ItemSettings.SetSetting("PosY", y)
        layer.ItemSettings.SetSetting("Width", width)
        layer.ItemSettings.SetSetting("Height", height)
        layer.ItemSettings.SetSetting("Font", "Arial")
        layer.ItemSettings.SetSetting("Message", name)
        Return layer
    End Function

    ' The pane renders its <img> and <map>; the data page finds the composed image in the cache by the img's id.
    <Fact>
    Public Sub TwoLayersComposeIntoOneImageAndAMapOfTheirAreas()
        StartRequest("PortalSite.aspx", "")
        Dim rep As New PortalItemRepositoryMemory()
        Dim paneItem As IPortalItem = rep.CreateItem("Picture")
        paneItem.ItemSettings.SetSetting("ImageWidth", 200)
        paneItem.ItemSettings.SetSetting("ImageHeight", 120)
        ' Hello covers x 10 to 130 and y 10 to 50, giving the map coords 10,10,130,50.
        Dim framed As IPortalItem = AddTextLayer(rep, paneItem, "Hello", 10, 10, 120, 40)
        framed.ItemSettings.SetSetting("Border", True)
        framed.ItemSettings.SetSetting("BackgroundColor", "#0000FF")
        ' World covers x 100 to 150 and y 60 to 90, giving 100,60,150,90.
        AddTextLayer(rep, paneItem, "World", 100, 60, 50, 30)

        Dim pane As New PortalLayeredImagePane()
        pane.PaneContext = New PortalData.DataContext(CType(Nothing, PortalData.DataContext), paneItem)
        Dim html As New StringWriter()
        pane.RenderControl(New HtmlTextWriter(html))

        ' The id in the image URL is HTML- then URL-decoded to get the cache key the pane stored
        ' the composed image under.
        Dim id As String = HttpUtility.UrlDecode(HttpUtility.HtmlDecode(Regex.Match(html.ToString(), "PortalLayeredImagePaneData\.aspx\?id=([^""]+)").Groups(1).Value))
        Dim cached As Object = Nothing
        Assert.True(PortalHelper.Cache.CheckObjectCache(id, cached))
        Dim image As PortalLayeredImagePane.LayeredImage = cached
        Assert.Equal("image/png", image.ContentType)
        Dim bmp As New Bitmap(New MemoryStream(image.ImageFile))
        Assert.Equal(New Size(200, 120), bmp.Size)
        ' The framed layer's background fills its area; outside the layers the image stays transparent.
        Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(125, 45).ToArgb())
        ' (190,5) lies outside both layers, so its alpha is 0.
        Assert.Equal(0, bmp.GetPixel(190, 5).A)

        Assert.Contains("<map name=""" & pane.MapName & """", image.Map)
        Assert.Contains("coords=""10,10,130,50""", image.Map)
        Assert.Contains("coords=""100,60,150,90""", image.Map)
        ' The pane writes the same map markup into its HTML that it caches with the image.
        Assert.Contains(image.Map, html.ToString())
    End Sub

    ' As PortalFile sends format=Thumbnail.
    <Fact>
    Public Sub ThumbnailOfALargerImageIs100By100()
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
        Dim source As New Bitmap(300, 200)
        source.Save(file, Imaging.ImageFormat.Png)
        source.Dispose()
        Dim tc As New ThumbnailCreator()
        tc.DesiredSize = New Size(100, 100)
        ' A 300x200 source comes out exactly 100x100.
        Assert.Equal(New Size(100, 100), tc.GetThumbNail(file).Size)
    End Sub

    ' PortalSite.aspx?format=GoogleSiteMap: the pages of the site a visitor may see, not its other children.
    <Fact>
    Public Sub SiteMapListsTheSitesPages()
        StartRequest("PortalSite.aspx", "format=GoogleSiteMap")
        Dim rep As New PortalItemRepositoryMemory()
        Dim siteItem As IPortalItem = rep.CreateItem("Demo")
        siteItem.ItemRoles(IPortalItem.Roles.ROLE_ACCESS) = "Everyone"
        PortalItemHelper.SetSubType(AddChild(rep, siteItem, "Home"), "Page")
        AddChild(rep, siteItem, "News")
        PortalItemHelper.SetSubType(AddChild(rep, siteItem, "Banner"), "Pane")
        ' Staff is limited to the role Staff, so the anonymous user must not see it.
        AddChild(rep, siteItem, "Staff").ItemRoles(IPortalItem.Roles.ROLE_ACCESS) = "Staff"
        Dim site As New PortalSite()
        site.Name = "Demo"
        site.SiteItem = siteItem

        Dim text As New StringWriter()
        PortalPageServices.RenderGoogleSiteMap(New HtmlTextWriter(text), site.PaneContext)

        Dim doc As New XmlDocument()
        doc.LoadXml(text.ToString())
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("s", "http://www.sitemaps.org/schemas/sitemap/0.9")
        Dim locs As New List(Of String)
        For Each loc As XmlNode In doc.SelectNodes("/s:urlset/s:url/s:loc", ns)
            locs.Add(loc.InnerText)
        Next
        Dim baseUrl As String = PortalSiteBase.AdjustedApplicationPath(True)
        ' Home (a Page) and News (no subtype) are listed; Banner, a Pane, and Staff are not.
        Assert.Equal(New String() {PortalSiteBase.BuildUrlToSitePage(baseUrl, site.PaneContext, "Demo", "Home", IPortalSite.Format.Normal, Nothing, PortalSite.EntryPage), _
                                   PortalSiteBase.BuildUrlToSitePage(baseUrl, site.PaneContext, "Demo", "News", IPortalSite.Format.Normal, Nothing, PortalSite.EntryPage)}, locs.ToArray())
        ' The base path comes from AdjustedApplicationPath(True), so every location is an absolute
        ' http URL.
        Assert.StartsWith("http://", locs(0))
    End Sub

    ' The URL the chart pane builds for one series of three values.
    <Fact>
    Public Sub ChartPageDrawsAPngOfTheRequestedSize()
        ' w and h give the image size checked below; the remaining parameters describe one series
        ' of three values.
        Dim png As Byte() = PortalChartPage.RenderChart(HttpUtility.ParseQueryString( _
            "t=bar&st=&to=v&d3d=0&ct=Sales&w=320&h=200&xc=3&yc=1&l_0=Series1&n_0_0=5&l_0_0=Jan&n_0_1=7&l_0_1=Feb&n_0_2=2&l_0_2=Mar&xc_0=3"))
        Assert.Equal(New Byte() {&H89, &H50, &H4E, &H47}, png.Take(4).ToArray())
        ' Decoding the bytes as a bitmap proves it is a whole image of 320 by 200.
        Assert.Equal(New Size(320, 200), New Bitmap(New MemoryStream(png)).Size)
    End Sub

End Class
