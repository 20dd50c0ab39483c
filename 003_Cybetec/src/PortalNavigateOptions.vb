''' <summary>
''' How IPortalSite.ChangePage moves to the new page. HardReload redirects the browser instead of
''' loading the page within the current request.
''' </summary>
<Flags()> _
Public Enum PortalNavigateOptions
    Normal = 0
    HardReload = 1
End Enum
