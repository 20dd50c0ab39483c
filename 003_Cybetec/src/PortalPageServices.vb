Imports System.Web
Imports System.Web.UI

''' <summary>
''' Documents a site serves besides its pages.
''' </summary>
Public Class PortalPageServices

    Public Const SiteMapNamespace As String = "http://www.sitemaps.org/schemas/sitemap/0.9"

    ''' <summary>
    ''' Writes the sitemaps.org 0.9 document of the site: one url per page (the active children of
    ''' the site item that are pages and that the visitor may access), at the absolute URL the site
    ''' builds for the page. format=GoogleSiteMap is answered before the site is set up; then the
    ''' site is found as PortalSite finds it: by the path (PortalSite.aspx/site), the "site"
    ''' parameter or the default site, and its base items are read.
    ''' </summary>
    Public Shared Sub RenderGoogleSiteMap(ByVal writer As HtmlTextWriter, ByVal context As PortalData.DataContext)
        Dim siteName As String = context.Site.Name
        Dim siteItem As IPortalItem = context.Site.SiteItem
        If siteItem Is Nothing Then
            siteName = RequestedSiteName()
            Dim siteinfo As PortalSites.SiteInfo = PortalSites.Sites(siteName)
            If siteinfo Is Nothing Then Throw New PortalFatalErrorException(PortalSiteBase.FatalError.SiteNotFound, siteName)
            Dim items As IPortalItemRepository = siteinfo.PortalItems(New PortalSites.SiteState(), False)
            If items.Collection IsNot Nothing AndAlso items.Collection.Children(PortalItemState.Active).Count = 1 Then
                siteItem = items.Collection.Children(PortalItemState.Active)(0)
            Else
                siteItem = items.GetItem(siteinfo.Name)
            End If
            If siteItem Is Nothing Then Throw New PortalFatalErrorException(PortalSiteBase.FatalError.SiteRootNotFound, siteName)
        End If

        Dim baseUrl As String = PortalSiteBase.AdjustedApplicationPath(True)
        writer.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
        writer.WriteLine("<urlset xmlns=""" & SiteMapNamespace & """>")
        For Each pageItem As IPortalItem In siteItem.Children(PortalItemState.Active)
            Dim subtype As String = PortalItemHelper.GetSubType(pageItem)
            If (subtype = "" OrElse subtype = "Page") AndAlso pageItem.IsAccessable Then
                writer.Write("  <url><loc>")
                writer.Write(System.Security.SecurityElement.Escape(PortalSiteBase.BuildUrlToSitePage(baseUrl, context, siteName, pageItem.ItemName, IPortalSite.Format.Normal, Nothing, PortalSite.EntryPage)))
                writer.WriteLine("</loc></url>")
            End If
        Next
        writer.WriteLine("</urlset>")
    End Sub

    ''' <summary>
    ''' The site name the request asks for, else the default site, in the order PortalSite uses.
    ''' </summary>
    Private Shared Function RequestedSiteName() As String
        Dim request As HttpRequest = HttpContext.Current.Request
        Dim pathinfo As String() = request.PathInfo.Split("/"c)
        If pathinfo.Length > 1 AndAlso pathinfo(1) <> "" Then Return pathinfo(1)
        If request.Params("site") <> "" Then Return request.Params("site")
        Dim defaultdomain As PortalSites.DomainInfo = PortalSites.Sites.Domains("Default")
        If defaultdomain IsNot Nothing AndAlso defaultdomain.DefaultSiteName <> "" Then
            Dim defaultsiteinfo As PortalSites.SiteInfo = defaultdomain.Sites(defaultdomain.DefaultSiteName)
            If defaultsiteinfo IsNot Nothing Then Return defaultsiteinfo.QualifiedName
        End If
        Return CybetecConfigSection.Current(HttpContext.Current).DefaultSite
    End Function

End Class
