Imports System.Web
Imports System.Web.UI

''' <summary>
''' Base page of PortalSite: the names of the selectors and request parameters the site page
''' reads, and the Shared URL helpers other classes use without a site page at hand.
''' </summary>
Public Class PortalSiteBase
    Inherits System.Web.UI.Page

    ' URL parameters and selectors naming the site and the page ("?Site=x&Page=y"). A page item's
    ' subtype is also PAGE_SELECTOR_NAME.
    Public Const SITE_SELECTOR_NAME As String = "Site"
    Public Const PAGE_SELECTOR_NAME As String = "Page"

    ' Request parameter carrying a whole selector list, LosFormatter-encoded (see GetSelectorsParam).
    Public Const SELECTORS_FIELD As String = "__SELECTORS"

    ' System selectors: the ID of the item shown in the admin pane, and its last settings tab.
    Public Const ADMIN_ITEM_SELECTOR As String = "$AdminItemID"
    Public Const ADMIN_LASTTAB_SELECTOR As String = "$AdminLastTab"

    Public Enum FatalError
        SiteNotFound
        SiteItemsNotFound
        SiteRootNotFound
    End Enum

    ' Objects kept for the lifetime of this page instance (IPortalSite.InstanceCache).
    Protected m_instanceCache As New Hashtable

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The application path of the current request, always ending in "/" (e.g. "/portal/"). With
    ''' absolute set, scheme, host and port come first ("http://host:8080/portal/").
    ''' </summary>
    Public Shared Function AdjustedApplicationPath(ByVal absolute As Boolean) As String
        Dim request As HttpRequest = HttpContext.Current.Request
        Dim path As String = request.ApplicationPath
        If Not path.EndsWith("/") Then path &= "/"
        If absolute Then path = request.Url.GetLeftPart(UriPartial.Authority) & path
        Return path
    End Function

    ''' <summary>
    ''' Gives the request parameter (name and value) that carries a selector list to another page;
    ''' PortalSite reads it back in LoadSelectors. selectors is a PortalSelectorList or a NameValue
    ''' array; without one, the selectors of the context's session are taken.
    ''' </summary>
    Public Shared Sub GetSelectorsParam(ByRef name As String, ByRef value As String, ByVal context As PortalData.DataContext, ByVal selectors As Object)
        If selectors Is Nothing Then selectors = context.SessionContext.Selectors
        Dim serialized As Object()
        If TypeOf selectors Is NameValue() Then
            serialized = PortalSelectorList.Serialize(DirectCast(selectors, NameValue()))
        Else
            serialized = DirectCast(selectors, PortalSelectorList).Serialize()
        End If
        Dim writer As New System.IO.StringWriter()
        Dim formatter As New LosFormatter()
        formatter.Serialize(writer, serialized)
        name = SELECTORS_FIELD
        value = writer.ToString()
    End Sub

    ''' <summary>
    ''' URL of a page of a site, e.g. "/portal/PortalSite.aspx?Site=Admin.Help&amp;Page=HelpTopic&amp;format=PageOnly&amp;__SELECTORS=...".
    ''' An empty site or page name is left out (the current or start one is then shown), as is the
    ''' Normal format. The selectors (see GetSelectorsParam) travel along when given.
    ''' </summary>
    Public Shared Function BuildUrlToSitePage(ByVal baseUrl As String, ByVal context As PortalData.DataContext, ByVal sitename As String, ByVal pagename As String, ByVal format As IPortalSite.Format, ByVal selectors As Object, ByVal entryPage As String) As String
        Dim params As New List(Of String)
        If sitename <> "" Then params.Add(SITE_SELECTOR_NAME & "=" & HttpUtility.UrlEncode(sitename))
        If pagename <> "" Then params.Add(PAGE_SELECTOR_NAME & "=" & HttpUtility.UrlEncode(pagename))
        If format <> IPortalSite.Format.Normal Then params.Add("format=" & format.ToString())
        If selectors IsNot Nothing Then
            Dim paramName As String = Nothing
            Dim paramValue As String = Nothing
            GetSelectorsParam(paramName, paramValue, context, selectors)
            params.Add(paramName & "=" & HttpUtility.UrlEncode(paramValue))
        End If

        Dim url As String = baseUrl
        If url <> "" AndAlso Not url.EndsWith("/") Then url &= "/"
        url &= entryPage
        If params.Count > 0 Then url &= "?" & String.Join("&", params.ToArray())
        Return url
    End Function

    ''' <summary>
    ''' The same URL below the application path of the current request.
    ''' </summary>
    Public Shared Function BuildUrlToSitePage(ByVal context As PortalData.DataContext, ByVal sitename As String, ByVal pagename As String, ByVal format As IPortalSite.Format, ByVal selectors As PortalSelectorList, ByVal entryPage As String) As String
        Return BuildUrlToSitePage(AdjustedApplicationPath(False), context, sitename, pagename, format, selectors, entryPage)
    End Function

    ''' <summary>
    ''' The item of the context's site with the given ID (the value of the ADMIN_ITEM_SELECTOR
    ''' selector), or Nothing when the ID is not a positive number or the site has no such item.
    ''' </summary>
    Public Shared Function FindAdminItem(ByVal context As PortalData.DataContext, ByVal itemID As Object) As IPortalItem
        Dim id As Integer = PortalHelper.SafeCInt(itemID, 0)
        If id <= 0 OrElse context.Site.SiteItems Is Nothing Then Return Nothing
        Return context.Site.SiteItems.ItemByID(id)
    End Function

End Class
