Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' Drawing of the border settings: the shape is laid on the border rectangle DetermineSizes
''' works out, filled with BackgroundColor by RenderBackground and outlined in BorderColor by
''' RenderBorder. Without Border both draw nothing.
''' </summary>
Partial Public MustInherit Class PortalLayeredImageSizeableLayer

  Protected Sub RenderBackground(ByVal rc As PortalLayeredImagePane.RenderContext)
    DetermineSizes(rc)
    If Not PaneContext.Item.ItemSettings.GetBooleanSetting("Border", False) Then Exit Sub

    Dim shape As GraphicsPath = BorderPath()
    Dim brush As New SolidBrush(PortalHelper.SafeColor(PaneContext.Item.Value("BackgroundColor"), Color.Transparent))
    Dim saveState As GraphicsState = rc.Graphics.Save()
    Try
      If PaneContext.Item.ItemSettings.GetBooleanSetting("BorderSmooth", False) Then rc.Graphics.SmoothingMode = SmoothingMode.AntiAlias
      rc.Graphics.FillPath(brush, shape)
    Finally
      rc.Graphics.Restore(saveState)
      brush.Dispose()
      shape.Dispose()
    End Try
  End Sub

  Protected Sub RenderBorder(ByVal rc As PortalLayeredImagePane.RenderContext)
    DetermineSizes(rc)
    If Not PaneContext.Item.ItemSettings.GetBooleanSetting("Border", False) Then Exit Sub

    Dim shape As GraphicsPath = BorderPath()
    ' A zero pen width draws the thinnest line the device has, one pixel.
    Dim borderPen As New Pen(PortalHelper.SafeColor(PaneContext.Item.Value("BorderColor"), Color.Black), CSng(m_penWidth))
    Dim saveState As GraphicsState = rc.Graphics.Save()
    Try
      If PaneContext.Item.ItemSettings.GetBooleanSetting("BorderSmooth", False) Then rc.Graphics.SmoothingMode = SmoothingMode.AntiAlias
      rc.Graphics.DrawPath(borderPen, shape)
    Finally
      rc.Graphics.Restore(saveState)
      borderPen.Dispose()
      shape.Dispose()
    End Try
  End Sub

  ''' <summary>
  ''' The BorderShape outline on m_borderRect. Rounded corners are arcs of m_radius; beveled corners
  ''' are cut m_radius along each edge. Any other shape value gives the plain rectangle.
  ''' </summary>
  Private Function BorderPath() As GraphicsPath
    Dim path As New GraphicsPath
    Dim r As RectangleF = m_borderRect
    Dim rad As Single = m_radius
    Select Case PaneContext.Item.Value("BorderShape")
      Case "roundedrect"
        If rad > 0 Then
          path.AddArc(r.Left, r.Top, rad * 2, rad * 2, 180, 90)
          path.AddArc(r.Right - rad * 2, r.Top, rad * 2, rad * 2, 270, 90)
          path.AddArc(r.Right - rad * 2, r.Bottom - rad * 2, rad * 2, rad * 2, 0, 90)
          path.AddArc(r.Left, r.Bottom - rad * 2, rad * 2, rad * 2, 90, 90)
          path.CloseFigure()
        Else
          path.AddRectangle(r)
        End If
      Case "bevelrect"
        path.AddPolygon(New PointF() {New PointF(r.Left + rad, r.Top), New PointF(r.Right - rad, r.Top), New PointF(r.Right, r.Top + rad), _
          New PointF(r.Right, r.Bottom - rad), New PointF(r.Right - rad, r.Bottom), New PointF(r.Left + rad, r.Bottom), _
          New PointF(r.Left, r.Bottom - rad), New PointF(r.Left, r.Top + rad)})
      Case "ellipse"
        path.AddEllipse(r)
      Case "diamond"
        Dim centerX As Single = r.Left + r.Width / 2
        Dim centerY As Single = r.Top + r.Height / 2
        path.AddPolygon(New PointF() {New PointF(centerX, r.Top), New PointF(r.Right, centerY), New PointF(centerX, r.Bottom), New PointF(r.Left, centerY)})
      Case Else
        path.AddRectangle(r)
    End Select
    Return path
  End Function

End Class
