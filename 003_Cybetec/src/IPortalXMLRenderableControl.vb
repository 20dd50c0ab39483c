''' <summary>
''' A control that writes its own data when a page is exported as XML.
''' </summary>
Public Interface IPortalXMLRenderableControl

    Sub RenderToXML(ByVal renderer As PortalXMLRenderer)

End Interface
