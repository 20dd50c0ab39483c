' Adds per-axis placement to a layered image layer: a scripted offset, a reference surface and an
' alignment, each set separately for X and Y. The admin field list adds these settings under fixed
' keys, and Position reads the same keys back from the item to compute the layer's top-left point
' for a render context. The shared arrays are indexed by axis number, so one loop body builds or
' evaluates both axes.
Imports System.Drawing
Imports Cybetec.Framework.UI
Imports System.Web.UI.HtmlControls
Imports Cybetec.PortalScript
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class PortalLayeredImagePositionableLayer
  Inherits PortalLayeredImageLayer
  Implements IPortalLayeredImagePositionableLayer


  Protected Shared LayerHorizPosition As FieldSubGroup = New FieldSubGroup(Layer, "Horizontal Position", 10)
  Protected Shared LayerVertPosition As FieldSubGroup = New FieldSubGroup(Layer, "Vertical Position", 20)
  Protected Shared LayerHorizPositionPos As FieldDescriptor = New FieldDescriptor(LayerHorizPosition, "Offset X", 10)
  Protected Shared LayerHorizPositionSize As FieldDescriptor = New FieldDescriptor(LayerHorizPosition, "Width", 20)
  Protected Shared LayerHorizPositionLayerAlignment As FieldDescriptor = New FieldDescriptor(LayerHorizPosition, "Layer Alignment", 30)
  Protected Shared LayerHorizPositionRelativeTo As FieldDescriptor = New FieldDescriptor(LayerHorizPosition, "Relative To", 40)
  Protected Shared LayerVertPositionPos As FieldDescriptor = New FieldDescriptor(LayerVertPosition, "Offset Y", 10)
  Protected Shared LayerVertPositionSize As FieldDescriptor = New FieldDescriptor(LayerVertPosition, "Height", 20)
  Protected Shared LayerVertPositionLayerAlignment As FieldDescriptor = New FieldDescriptor(LayerVertPosition, "Layer Alignment", 30)
  Protected Shared LayerVertPositionRelativeTo As FieldDescriptor = New FieldDescriptor(LayerVertPosition, "Relative To", 40)

  ''' <summary>
  ''' These arrays run in parallel: entry 0 serves X and entry 1 serves Y, so a change to one must
  ''' be matched in every other.
  ''' </summary>
  Protected Shared Axis As String() = New String() {"X", "Y"}
  Protected Shared SubGroups As FieldSubGroup() = New FieldSubGroup() {LayerHorizPosition, LayerVertPosition}
  ''' <summary>
  ''' These are only display labels for the alignment choices; the stored values are near, far,
  ''' near-outside and far-outside.
  ''' </summary>
  Protected Shared InNear As String() = New String() {"Same left edge", "Same top edge"}
  Protected Shared InFar As String() = New String() {"Same right edge", "Same bottom edge"}
  Protected Shared OutNear As String() = New String() {"To the left", "Above"}
  Protected Shared OutFar As String() = New String() {"To the right", "Below"}
  Protected Shared PosFieldDescriptors As FieldDescriptor() = New FieldDescriptor() {LayerHorizPositionPos, LayerVertPositionPos}
  Protected Shared SizeFieldDescriptors As FieldDescriptor() = New FieldDescriptor() {LayerHorizPositionSize, LayerVertPositionSize}
  Protected Shared RelToFieldDescriptors As FieldDescriptor() = New FieldDescriptor() {LayerHorizPositionRelativeTo, LayerVertPositionRelativeTo}
  Protected Shared AlignFieldDescriptors As FieldDescriptor() = New FieldDescriptor() {LayerHorizPositionLayerAlignment, LayerVertPositionLayerAlignment}


  ''' <summary>
  ''' For each axis in turn, this appends a scriptable offset ("PosX"/"PosY"), a reference choice
  ''' ("PosModeX"/"PosModeY") and an alignment choice ("PosAlignX"/"PosAlignY"). These key names
  ''' must match the ones Position reads.
  ''' </summary>
  Default Public Overrides ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As System.Collections.ArrayList
    Get
      Dim adminFieldList As ArrayList = MyBase.GetAdminFieldList(context)
      Dim chooserField As PortalFieldChoice
      Dim axisIndex As Integer

      ' The loop bounds are used as array indexes, so the axis values must stay within the
      ' two-entry arrays above.
      For axisIndex = DimensionedPointF.Axis.X To DimensionedPointF.Axis.Y
        PortalData.DataCollection.CreateScriptableChoice(adminFieldList, context.Item, "Pos" & Axis(axisIndex), _
          PosFieldDescriptors(axisIndex), context, False, Nothing, False)

        chooserField = New PortalFieldChoice(context.Item, "PosMode" & Axis(axisIndex), RelToFieldDescriptors(axisIndex), False, False)
        ' Position uses the current rectangle for any value other than "prev" or "parent",
        ' including this empty one.
        chooserField.AddItem("Overall Image", "", False)
        chooserField.AddItem("Previous Layer", "prev", False)
        chooserField.AddItem("Parent Layer", "parent", False)
        adminFieldList.Add(chooserField)
        chooserField = New PortalFieldChoice(context.Item, "PosAlign" & Axis(axisIndex), AlignFieldDescriptors(axisIndex), False, False)
        ' Outside alignments put the layer beyond the reference edge; inside alignments line its
        ' edge up with that edge.
        chooserField.AddItem(OutNear(axisIndex), "near-outside", False)
        chooserField.AddItem(InNear(axisIndex), "near", False)
        chooserField.AddItem("Center", "center", False)
        chooserField.AddItem(InFar(axisIndex), "far", False)
        chooserField.AddItem(OutFar(axisIndex), "far-outside", False)
        adminFieldList.Add(chooserField)
      Next

      Return adminFieldList
    End Get
  End Property
  ''' <summary>
  ''' For each axis, this picks a reference rectangle, places the layer against it by alignment,
  ''' then adds the scripted offset. Alignments that subtract the size need it. When no size is
  ''' given it is zero, so near-outside and far land on the edge itself and center lands on the
  ''' midpoint.
  ''' </summary>
  Overridable ReadOnly Property Position(ByVal rc As PortalLayeredImagePane.RenderContext, Optional ByVal size As DimensionedPointF = Nothing) As System.Drawing.PointF Implements IPortalLayeredImagePositionableLayer.Position
    Get
      Dim referenceSurface As New DimensionedRectangleF(rc.CurrentRect)
      Dim prevSurface As New DimensionedRectangleF(rc.PrevRect)
      Dim parentSurface As New DimensionedRectangleF(rc.ParentRect)
      Dim layerPosition As New DimensionedPointF()
      Dim tempValue As String
      If size Is Nothing Then
        size = New DimensionedPointF(0, 0)
      End If

      For axisIndex As Integer = DimensionedPointF.Axis.X To DimensionedPointF.Axis.Y

        tempValue = PaneContext.Item.Value("PosMode" & Axis(axisIndex))
        If tempValue = "prev" Then
          referenceSurface = prevSurface
        ElseIf tempValue = "parent" Then
          referenceSurface = parentSurface
        Else
          ' The rectangle is rebuilt on each axis because the previous iteration may have left
          ' referenceSurface pointing at the prev or parent surface.
          referenceSurface = New DimensionedRectangleF(rc.CurrentRect)
        End If
        ' An alignment outside the five known values leaves this axis at its initial value, so
        ' only the offset is applied.
        tempValue = PaneContext.Item.Value("PosAlign" & Axis(axisIndex))
        ' Example: the reference spans 100 to 300 and the layer is 50 wide. Near-outside gives 50,
        ' near 100, center 175, far 250 and far-outside 300.
        If tempValue = "near-outside" Then
          layerPosition(axisIndex) = referenceSurface(DimensionedRectangleF.Extent.Near, axisIndex) - size(axisIndex)
        ElseIf tempValue = "near" Then
          layerPosition(axisIndex) = referenceSurface(DimensionedRectangleF.Extent.Near, axisIndex)
        ElseIf tempValue = "center" Then
          layerPosition(axisIndex) = (referenceSurface(DimensionedRectangleF.Extent.Near, axisIndex) + referenceSurface(DimensionedRectangleF.Extent.Far, axisIndex)) / 2 _
            - size(axisIndex) / 2
        ElseIf tempValue = "far" Then
          layerPosition(axisIndex) = referenceSurface(DimensionedRectangleF.Extent.Far, axisIndex) - size(axisIndex)
        ElseIf tempValue = "far-outside" Then
          layerPosition(axisIndex) = referenceSurface(DimensionedRectangleF.Extent.Far, axisIndex)
        End If
        ' The offset is a script evaluated against the render's data context; a result that cannot
        ' be converted falls back to 0.
        layerPosition(axisIndex) += PortalHelper.SafeCDouble(PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("Pos" & Axis(axisIndex)), rc.DataContext, Nothing, Nothing, Nothing), 0)
      Next
      Return layerPosition.PointF
    End Get
  End Property


End Class
