' Streams a layered image held in the portal object cache under the request's "id". It sends the
' main image, or the extension image when parameter "e" is "1".
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports System.Security.Cryptography


Public Class PortalLayeredImagePaneData
  Inherits Page


  Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    Dim layeredImage As PortalLayeredImagePane.LayeredImage = Nothing
    Dim cacheId As String = Request.Params("id")

    ' On a cache miss, none of the response handling below runs.
    If PortalHelper.Cache.CheckObjectCache(cacheId, layeredImage) Then
      Response.Clear()
      Response.ContentType = layeredImage.ContentType
      ' The "r" format writes the UTC build time as an RFC 1123 date, which is the form HTTP
      ' expects for Last-Modified.
      Response.AddHeader("Last-Modified", layeredImage.BuildTime.ToUniversalTime().ToString("r"))
      If Request.Params("e") <> "1" Then
        If Not layeredImage.ImageFile Is Nothing Then
          Response.BinaryWrite(layeredImage.ImageFile)
        End If
      Else
        If Not layeredImage.ExtensionImageFile Is Nothing Then
          Response.BinaryWrite(layeredImage.ExtensionImageFile)
        End If
      End If
      Response.End()
    End If

  End Sub


End Class
