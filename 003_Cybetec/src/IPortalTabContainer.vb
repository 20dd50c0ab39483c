''' <summary>
''' The tab strip of a site frame: the site names the current tab (the page) and asks for the tabs.
''' </summary>
Public Interface IPortalTabContainer

    Property CurrentTab() As String

    Sub BuildTabs()

End Interface
