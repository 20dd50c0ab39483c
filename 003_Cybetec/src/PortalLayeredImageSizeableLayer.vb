' Extends positionable layers with a scripted width and height and an optional border. The admin
' list adds size, border and click-action fields. Size evaluates the width and height scripts, and
' BoundingRect places that size through Position. DetermineSizes works out the pen width, margins,
' radius, border rectangle and contents rectangle from the border settings and caches them.
' Margins and ContentsRect start that work on first use, so the cached values reflect the first
' render context passed in.
Imports System.Drawing
Imports Cybetec.Framework.UI
Imports System.Web.UI.HtmlControls
Imports Cybetec.PortalScript
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public MustInherit Class PortalLayeredImageSizeableLayer
  Inherits PortalLayeredImagePositionableLayer
  Implements IPortalLayeredImageSizeableLayer


  ''' <summary>
  ''' This is typed Object, so the test in DetermineSizes is a late-bound comparison. Nothing in
  ''' this class resets it, so the geometry is computed once per instance.
  ''' </summary>
  Protected m_sizesDetermined As Object = False
  ''' <summary>
  ''' DetermineSizes sets this to 0 whenever the configured border width is 1 or less.
  ''' </summary>
  Protected m_penWidth As Double = 0
  Protected m_borderRect As RectangleF
  Protected m_boundingRect As RectangleF
  Protected m_contentsRect As RectangleF
  ''' <summary>
  ''' This is the inset from the bounding rectangle to the contents on each side; it stays zero
  ''' unless the border is on.
  ''' </summary>
  Protected m_margins As SizeF
  Protected m_radius As Single

  Protected Shared LayerBorder As FieldSubGroup = New FieldSubGroup(Layer, "Border", 90)
  Protected Shared LayerBorderVisible As FieldDescriptor = New FieldDescriptor(LayerBorder, "Visible", 10)
  Protected Shared LayerBorderColor As FieldDescriptor = New FieldDescriptor(LayerBorder, "Color", 20)
  Protected Shared LayerBorderBackgroundColor As FieldDescriptor = New FieldDescriptor(LayerBorder, "Background Color", 30)
  Protected Shared LayerBorderSmooth As FieldDescriptor = New FieldDescriptor(LayerBorder, "Smooth", 40)
  Protected Shared LayerBorderWidth As FieldDescriptor = New FieldDescriptor(LayerBorder, "Width", 50)
  Protected Shared LayerBorderOffset As FieldDescriptor = New FieldDescriptor(LayerBorder, "Offset", 60)
  Protected Shared LayerBorderShape As FieldDescriptor = New FieldDescriptor(LayerBorder, "Shape", 70)
  Protected Shared LayerBorderRadius As FieldDescriptor = New FieldDescriptor(LayerBorder, "Radius", 80)

  ''' <summary>
  ''' Adds the Width and Height scripts and the Border toggle. The border details follow only when
  ''' Border is on. The radius field is offered only for rounded and beveled shapes, the only shapes
  ''' whose radius changes the margins. The click action's fields come last.
  ''' </summary>
  Default Public Overrides ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As System.Collections.ArrayList
    Get
      Dim adminFieldList As ArrayList = MyBase.GetAdminFieldList(context)
      PortalData.DataCollection.CreateScriptableChoice(adminFieldList, PaneContext.Item, "Width", SizeFieldDescriptors(0), context, False, Nothing, False)
      PortalData.DataCollection.CreateScriptableChoice(adminFieldList, PaneContext.Item, "Height", SizeFieldDescriptors(1), context, False, Nothing, False)
      Dim chooserField As PortalFieldChoice
      Dim clickAction As PortalAction

      adminFieldList.Add(New PortalFieldBoolean(PaneContext.Item, "Border", LayerBorderVisible, False, True, Nothing))
      ' This reads the saved setting, so the border fields follow Border's stored state.
      If PaneContext.Item.ItemSettings.GetBooleanSetting("Border", False) Then
        adminFieldList.Add(New PortalField(PaneContext.Item, "BorderColor", LayerBorderColor, 20, False, False))
        adminFieldList.Add(New PortalField(PaneContext.Item, "BackgroundColor", LayerBorderBackgroundColor, 20, False, False))
        adminFieldList.Add(New PortalFieldBoolean(PaneContext.Item, "BorderSmooth", LayerBorderSmooth, False, False, Nothing))
        adminFieldList.Add(New PortalFieldNumeric(PaneContext.Item, "BorderWidth", LayerBorderWidth, 8, False, False))
        adminFieldList.Add(New PortalFieldNumeric(PaneContext.Item, "BorderOffset", LayerBorderOffset, 8, False, False))
        chooserField = New PortalFieldChoice(PaneContext.Item, "BorderShape", LayerBorderShape, False, True)
        chooserField.AddItem("Rectangle", "rect", False)
        chooserField.AddItem("Rounded Rectangle", "roundedrect", False)
        chooserField.AddItem("Circle / Ellipse", "ellipse", False)
        chooserField.AddItem("Diamond", "diamond", False)
        chooserField.AddItem("Beveled Rectangle", "bevelrect", False)
        adminFieldList.Add(chooserField)
        Select Case PaneContext.Item.Value("BorderShape")
          Case "roundedrect", "bevelrect"
            adminFieldList.Add(New PortalFieldNumeric(PaneContext.Item, "BorderRadius", LayerBorderRadius, 8, False, False))
        End Select
      End If

      clickAction = New PortalAction("Click", FieldGroups.ActionClick)
      clickAction.GetAdminFieldList(adminFieldList, context, Nothing)

      Return adminFieldList
    End Get
  End Property
  ''' <summary>
  ''' Both scripts are evaluated on every call; a dimension whose result does not convert to a
  ''' number becomes 0.
  ''' </summary>
  Overridable ReadOnly Property Size(ByVal rc As PortalLayeredImagePane.RenderContext) As System.Drawing.SizeF Implements IPortalLayeredImageSizeableLayer.Size
    Get
      Dim width As Object
      Dim height As Object

      width = PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("Width"), rc.DataContext, Nothing, Nothing, Nothing)
      height = PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("Height"), rc.DataContext, Nothing, Nothing, Nothing)

      Dim layerSize As SizeF = New SizeF(CSng(PortalHelper.SafeCDouble(width, 0)), CSng(PortalHelper.SafeCDouble(height, 0)))
      Return layerSize
    End Get
  End Property
  ''' <summary>
  ''' The size is passed into Position so that near-outside, center and far alignments place the
  ''' whole rectangle correctly.
  ''' </summary>
  Overridable ReadOnly Property BoundingRect(ByVal rc As PortalLayeredImagePane.RenderContext) As System.Drawing.RectangleF Implements IPortalLayeredImageSizeableLayer.BoundingRect
    Get
      Dim layerSize = Me.Size(rc)
      Dim layerRect = New RectangleF(Me.Position(rc, New DimensionedPointF(layerSize.Width, layerSize.Height)), layerSize)
      Return layerRect
    End Get
  End Property
  ''' <summary>
  ''' Fills the cached geometry once; later calls return at once, even with a different render
  ''' context.
  ''' </summary>
  Protected Sub DetermineSizes(ByVal rc As PortalLayeredImagePane.RenderContext)
    If m_sizesDetermined <> False Then
      Exit Sub
    End If
    m_sizesDetermined = True
    If PaneContext.Item.ItemSettings.GetBooleanSetting("Border", False) Then
      Dim borderOffset As Double
      Dim borderSmooth As Boolean

      Dim borderShape As String
      m_penWidth = PortalHelper.SafeCDouble(PaneContext.Item.Value("BorderWidth"), 0)
      borderOffset = PortalHelper.SafeCDouble(PaneContext.Item.Value("BorderOffset"), 0)
      borderSmooth = PaneContext.Item.ItemSettings.GetBooleanSetting("BorderSmooth", False)

      borderShape = PaneContext.Item.Value("BorderShape")
      ' A width of 1 or less draws as a hairline, with pen width 0 and a fixed margin of 2.
      ' Thicker pens use the pen width as the margin, plus 1 when smoothing is on.
      If m_penWidth <= 1 Then
        m_penWidth = 0
        m_margins.Width = 2
        m_margins.Height = 2
      Else
        If borderSmooth Then
          m_margins.Width = m_penWidth + 1
          m_margins.Height = m_penWidth + 1
        Else
          m_margins.Width = m_penWidth
          m_margins.Height = m_penWidth
        End If
      End If
      ' The radius defaults to 4 and is raised to at least the pen width.
      m_radius = PortalHelper.SafeCDouble(PaneContext.Item.Value("BorderRadius"), 4)
      m_radius = Math.Max(m_radius, m_penWidth)

      Select Case borderShape
        Case "roundedrect"
          ' 0.707 approximates cos 45°. Example: with pen 3 and radius 4, a rounded rectangle adds
          ' 4×0.293 + 3×0.3535 ≈ 2.23 to each margin, and a bevel adds 2 + 1.06 ≈ 3.06.
          Dim roundedRadius As Single = CSng(m_radius * (1 - 0.707) + m_penWidth * 0.707 / 2)
          m_margins.Width += roundedRadius
          m_margins.Height += roundedRadius
        Case "bevelrect"
          Dim bevelRadius As Single = CSng(m_radius / 2 + m_penWidth * 0.707 / 2)
          m_margins.Width += bevelRadius
          m_margins.Height += bevelRadius
        Case "ellipse"

        Case "diamond"

      End Select
      ' BoundingRect calls the overridable Size, which may call Margins and re-enter this method.
      ' The flag set above stops the recursion, and the margins are already final by this point.
      m_boundingRect = BoundingRect(rc)


      ' The rectangle is grown by the offset, then shrunk by half the pen so a stroke centred on
      ' the path stays inside. Example: bounds 100×50, offset 0 and pen 4 give 96×46 at (2,2).
      m_borderRect = RectangleF.Inflate(m_boundingRect, CSng(borderOffset), CSng(borderOffset))
      m_borderRect.Inflate(CSng(-m_penWidth / 2), CSng(-m_penWidth / 2))
      ' For pens under 1.5 wide, and for every smoothed border, this trims one unit from the width
      ' and height only.
      If (m_penWidth < 1.5) Or borderSmooth Then
        m_borderRect.Width = CSng(m_borderRect.Width - 1)
        m_borderRect.Height = CSng(m_borderRect.Height - 1)
      End If

      ' The contents are inset by the margins on every side and ignore the border offset; for
      ' example, width 100 with margin 3 leaves 94.
      m_contentsRect = RectangleF.Inflate(m_boundingRect, m_margins.Width * -1, m_margins.Height * -1)

      Select Case PaneContext.Item.Value("BorderShape")
        Case "roundedrect", "bevelrect"
          ' The radius is clamped to half the border rectangle's smaller side, while the margins
          ' above were computed from the unclamped radius.
          m_radius = CSng(Math.Min(m_radius, (m_borderRect.Height) / 2))
          m_radius = CSng(Math.Min(m_radius, (m_borderRect.Width) / 2))
        Case "ellipse"

        Case "diamond"

      End Select
    Else
      ' With no border, the contents fill the bounding rectangle and the margins and pen width
      ' stay zero.
      m_boundingRect = BoundingRect(rc)
      m_contentsRect = m_boundingRect
    End If
  End Sub
  ''' <summary>
  ''' Both accessors run DetermineSizes first, so the cached fields are filled before they are read.
  ''' </summary>
  Protected Function Margins(ByVal rc As PortalLayeredImagePane.RenderContext) As System.Drawing.SizeF
    DetermineSizes(rc)
    Return m_margins
  End Function
  Protected Function ContentsRect(ByVal rc As PortalLayeredImagePane.RenderContext) As System.Drawing.RectangleF
    DetermineSizes(rc)
    Return m_contentsRect
  End Function


End Class
