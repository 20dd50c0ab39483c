''' <summary>
''' A layer of a layered image that places itself against the image, the previous layer or its
''' parent layer. size is the layer's own extent, used by the far and center alignments.
''' </summary>
Public Interface IPortalLayeredImagePositionableLayer

    ReadOnly Property Position(ByVal rc As PortalLayeredImagePane.RenderContext, Optional ByVal size As DimensionedPointF = Nothing) As System.Drawing.PointF

End Interface
