''' <summary>
''' ServerFileList.aspx: the server file list alone, on the file areas of the site the "Site"
''' parameter names (PortalSite's site names), opened on the "ResourceUrl" parameter or the first area.
''' </summary>
Public Class ServerFileListPage
    Inherits System.Web.UI.Page

    Protected WithEvents ServerFileListCtrl As ServerFileList

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim site As PortalSites.SiteInfo = PortalSites.Sites(Request.Params("Site"))
        ServerFileListCtrl.Params.SiteInfo = site
        ServerFileListCtrl.Params.Areas = site.AvailableAreas
        If Not IsPostBack Then
            ServerFileListCtrl.ResourceUrl = Request.Params("ResourceUrl")
            ServerFileListCtrl.DataBind()
        End If
    End Sub

End Class
