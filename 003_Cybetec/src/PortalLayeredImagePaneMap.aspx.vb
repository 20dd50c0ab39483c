' Returns the image-map markup of a layered image cached under the request's "id" as ISO-8859-1
' encoded HTML, with the image's build time as Last-Modified.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Text


Public Class PortalLayeredImagePaneMap
  Inherits Page


  Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    Dim layeredImage As PortalLayeredImagePane.LayeredImage = Nothing
    Dim cacheId As String = Request.Params("id")

    If PortalHelper.Cache.CheckObjectCache(cacheId, layeredImage) Then
      Response.Clear()
      Response.AddHeader("Last-Modified", layeredImage.BuildTime.ToUniversalTime().ToString("r"))
      Response.ContentType = "text/html"
      ' Characters that ISO-8859-1 cannot represent are swapped for the encoding's fallback
      ' character.
      Response.BinaryWrite(System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(layeredImage.Map))
      Response.End()
    End If

  End Sub


End Class
