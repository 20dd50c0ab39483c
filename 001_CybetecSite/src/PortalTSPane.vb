' An empty part of the remote desktop pane Cybetec.Site.PortalTSPane (PortalTSPane.ascx.vb): the
' root namespace puts both in Cybetec.Site, so they are one class.
Partial Public Class PortalTSPane

End Class
