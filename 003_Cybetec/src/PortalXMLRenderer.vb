Imports System.Xml
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Writes a control tree as an XML document straight to the HTTP response, then ends the response.
''' </summary>
Public Class PortalXMLRenderer
    Private m_xmlWriter As XmlWriter
    Sub New()
    End Sub

    Property Writer() As XmlWriter
        Get
            Return m_xmlWriter
        End Get
        Set(ByVal Value As XmlWriter)
            m_xmlWriter = Value
        End Set
    End Property
    Private m_rootExists As Boolean = False
    Property RootExists() As Boolean
        Get
            Return m_rootExists
        End Get
        Set(ByVal Value As Boolean)
            m_rootExists = Value
        End Set
    End Property

    Sub RenderToXML(ByVal basectrl As Control)
        HttpContext.Current.Response.Clear()
        HttpContext.Current.Response.ContentType = "text/xml"
        ' With no encoding given, XmlTextWriter writes UTF-8.
        Writer = New System.Xml.XmlTextWriter(HttpContext.Current.Response.OutputStream, Nothing)
        ' Exceptions from rendering are passed on to the caller, after the document is closed below.
        Try
            Writer.WriteStartDocument()
            RenderCtrlToXML(basectrl)
        Finally
            'make sure the document is at least valid
            If Writer.WriteState = WriteState.Prolog OrElse Writer.WriteState = WriteState.Start Then
                Writer.WriteStartElement("root") 'dummy root element
                Writer.WriteEndElement()
            End If
            Writer.WriteEndDocument()
            Writer.Close()
            Writer = Nothing
        End Try
        HttpContext.Current.Response.Flush()
        HttpContext.Current.Response.Cache.SetCacheability(HttpCacheability.Private)
        ' Ends the response, so nothing after this call runs for the request.
        HttpContext.Current.Response.End()

    End Sub

    ''' <summary>
    ''' A control that implements the interface renders itself and decides what to do with its
    ''' children. Other controls add no XML of their own; only their children are visited.
    ''' </summary>
    Sub RenderCtrlToXML(ByVal ctrl As Control)
        If TypeOf ctrl Is IPortalXMLRenderableControl Then
            DirectCast(ctrl, IPortalXMLRenderableControl).RenderToXML(Me)
        Else
            RenderChildrenToXML(ctrl)
        End If
    End Sub

    Sub RenderChildrenToXML(ByVal ctrl As Control)
        For Each child As Control In ctrl.Controls()
            RenderCtrlToXML(child)
        Next
    End Sub

    ''' <summary>
    ''' Text goes out as CDATA, so markup characters are not escaped. A "]]&gt;" in the text is
    ''' split over two CDATA sections, which WriteCData would reject.
    ''' </summary>
    Sub WriteString(ByVal str As String)
        Writer.WriteRaw("<![CDATA[" & str.Replace("]]>", "]]]]><![CDATA[>") & "]]>")
    End Sub

End Class
