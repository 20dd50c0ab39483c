''' <summary>
''' Code-behind for the default page; its load handler does nothing.
''' </summary>
Public Class _Default
  Inherits System.Web.UI.Page

  Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

  End Sub

End Class
