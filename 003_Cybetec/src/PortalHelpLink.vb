''' <summary>
''' Emits a help icon link as literal markup. Topic names are gathered from the XML files under the
''' help site's topic folder and cached. A link appears when the topic exists, or, for users in the
''' designer role, with a "missing" icon; otherwise the control renders nothing.
''' </summary>
Public Class PortalHelpLink
    Inherits System.Web.UI.LiteralControl

    Sub New(ByVal context As PortalData.DataContext, ByVal topic As String, Optional ByVal largeIcon As Boolean = False)
        MyBase.New(LinkHtml(context, topic, New NameValue() {New NameValue("?AdminHelpTopic", topic)}, largeIcon))
    End Sub

    Private Shared Function HelpTopics(ByVal context As PortalData.DataContext) As List(Of String)
        Dim topics As List(Of String) = Nothing
        topics = CType(System.Web.HttpContext.Current.Cache("_helpTopicNames"), List(Of String))
        If topics Is Nothing Then
            topics = New List(Of String)
            Dim topicsPath As String = PortalSites.Sites("Admin.Help").AvailableAreas("HelpTopics").LocalPath("", context)
            Dim pathLength As Integer = topicsPath.Length
            For Each topicFile As String In System.IO.Directory.GetFiles(topicsPath, "*.xml", System.IO.SearchOption.AllDirectories)
                ' The folder path's length is cut from the front and the four characters of ".xml"
                ' from the end, with backslashes turned into slashes: under a folder "C:\help\"
                ' the file "C:\help\Forms\Edit.xml" becomes "Forms/Edit".
                topics.Add(topicFile.Substring(pathLength, topicFile.Length - pathLength - 4).Replace("\"c, "/"c))
            Next
            System.Web.HttpContext.Current.Cache.Add("_helpTopicNames", topics, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, New TimeSpan(0, 20, 0), System.Web.Caching.CacheItemPriority.Normal, Nothing)
            ' Sorting the cached instance in place keeps the list ordered for the BinarySearch in
            ' HelpAvailable; the cache entry slides, expiring after 20 idle minutes.
            topics.Sort()
        End If
        Return topics
    End Function

    Public Shared Function HelpAvailable(ByVal context As PortalData.DataContext, ByVal topicName As String) As Object
        Return HelpTopics(context).BinarySearch(topicName) >= 0
    End Function

    Public Shared Function LinkHtml(ByVal context As PortalData.DataContext, ByVal topic As String, ByVal selectors As NameValue(), Optional ByVal largeIcon As Boolean = False) As String
        Dim available As Boolean
        Dim helpUrl As String = CybetecConfigSection.Current(Nothing).HelpUrl
        If helpUrl = "" Then
            helpUrl = PortalSiteBase.AdjustedApplicationPath(False)
        End If
        available = HelpAvailable(context, topic)
        Dim isDesigner As Boolean = False
        If Not available Then
            ' The role lookup runs only when the topic is missing.
            isDesigner = PortalUser.IsInRoles("_WFDesigner", context.Item, 0)
        End If
        If available OrElse isDesigner Then
            Dim icon As String = IIf(available, "help2.gif", "helpmissing2.gif")
            ' The popup URL carries the selectors; IIf picks either the 24-pixel medium icon or
            ' the 16-pixel one, and closes the anchor in both cases.
            Return "<a href=""javascript: void(0);"" onclick=""javascript:window.open('" & PortalSiteBase.BuildUrlToSitePage(helpUrl, Nothing, "Admin.Help", "HelpTopic", IPortalSite.Format.PageOnly, selectors, "PortalSite.aspx") & "','CybetecHelp','height=400,width=500,resizable=1,scrollbars=1,status=0,toolbar=0',true);"">" & "<img src=""Styles/Standard/Layout/Icons/" & IIf(largeIcon, "Medium/OnWhite/" & icon & """ width=""24"" height=""24"" /></a>", "OnWhite/" & icon & """ width=""16"" height=""16"" /></a>")
        End If
        Return ""
    End Function
End Class
