''' <summary>
''' Holds only designer setup and an empty load handler for a user control, so it adds no behaviour
''' of its own.
''' </summary>
Public Class AccessDenied
  Inherits System.Web.UI.UserControl

  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

  End Sub

  Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
    '
    ' Required by the Web Form Designer.
    '
    InitializeComponent()
  End Sub

  '<---- Manually Added Code ---->
  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
  End Sub
End Class
