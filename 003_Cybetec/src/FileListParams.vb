''' <summary>
''' Carries options, a data context, file areas and site info as public fields; options default to
''' All.
''' </summary>
Public Class FileListParams
    Public Options As FileListOptions = FileListOptions.All
    Public Context As PortalData.DataContext
    Public Areas As PortalSites.FileAreaCollection = Nothing
    Public SiteInfo As PortalSites.SiteInfo = Nothing
End Class
