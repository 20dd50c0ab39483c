''' <summary>
''' This global-namespace class shares its name with Cybetec.Site.PortalTSPane but none of its
''' members.
''' </summary>
Public Class PortalTSPane

End Class
