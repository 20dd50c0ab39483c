Imports System.Web

''' <summary>
''' Helper functions for the First Steps Discip.
''' </summary>
Public Class FirstSteps

    ''' <summary>
    ''' Gets the first page of the first steps. All pages in the discip should link to that page.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function FirstPage() As IPortalItem
        Dim item As IPortalItem = Nothing

        ' Every missing link throws, so callers get either a non-null item or an exception.
        Dim info As PortalSites.SiteInfo = PortalSites.Sites("Admin.FirstSteps")

        If info Is Nothing Then Throw New Exception("Missing FirstSteps Helper Site")

        ' The repository is taken from the site's default indexer with a Nothing argument.
        Dim rep As IPortalItemRepository = info(Nothing)

        If (rep Is Nothing) Then Throw New Exception("Could not load FirstSteps Helper Site")

        item = rep.GetItem("FirstPage")
        If item Is Nothing Then Throw New Exception("Could not find FirstPage in FirstSteps Helper Site")
        Return item
    End Function

End Class
