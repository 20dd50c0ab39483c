''' <summary>
''' A layer of a layered image with an extent of its own. BoundingRect is the area it covers in
''' the image, and the pane uses it for the layer's area in the image map.
''' </summary>
Public Interface IPortalLayeredImageSizeableLayer

    ReadOnly Property Size(ByVal rc As PortalLayeredImagePane.RenderContext) As System.Drawing.SizeF
    ReadOnly Property BoundingRect(ByVal rc As PortalLayeredImagePane.RenderContext) As System.Drawing.RectangleF

End Interface
