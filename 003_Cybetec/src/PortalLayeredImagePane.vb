Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Composes its child items, the layers, into one image with an HTML image map that has an area
''' for each sizeable layer. The result is kept in the cache, where PortalLayeredImagePaneData.aspx
''' serves the image and PortalLayeredImagePaneMap.aspx the map, both by the cache id in "id".
''' </summary>
Public Class PortalLayeredImagePane
    Inherits System.Web.UI.UserControl
    Implements IPortalItemControl, IPortalAdminableControl

    ''' <summary>
    ''' What a layer draws with. CurrentRect is the whole image, ParentRect the enclosing layer's
    ''' rectangle (the whole image for top-level layers), PrevRect the rectangle of the layer
    ''' drawn before at the same level (ParentRect for the first). Dependancies collects the
    ''' files the image was drawn from; a change to any of them drops the cached image.
    ''' </summary>
    Public Class RenderContext
        Public Graphics As System.Drawing.Graphics
        Public DataContext As PortalData.DataContext
        Public CurrentRect As RectangleF
        Public ParentRect As RectangleF
        Public PrevRect As RectangleF
        Public Dependancies As New ArrayList
    End Class

    ''' <summary>
    ''' The composed result as the cache holds it. ExtensionImageFile is served for "e=1"; this
    ''' pane composes no extension image and leaves it Nothing.
    ''' </summary>
    Public Class LayeredImage
        Public BuildTime As Date
        Public ContentType As String
        Public ImageFile As Byte()
        Public ExtensionImageFile As Byte()
        Public Map As String
    End Class

    Public Shared ViewAppearanceImageWidth As New FieldDescriptor(FieldGroups.ViewAppearance, "Image Width", 50)
    Public Shared ViewAppearanceImageHeight As New FieldDescriptor(FieldGroups.ViewAppearance, "Image Height", 60)
    Public Shared ViewAppearanceBackgroundColor As New FieldDescriptor(FieldGroups.ViewAppearance, "Background Color", 70)
    Public Shared ViewCache As New FieldSubGroup(FieldGroups.View, "Caching", 150)

    Private Const CacheName As String = "LayeredImage"

    Private m_context As PortalData.DataContext

    Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    Public ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As ArrayList Implements IPortalAdminableControl.GetAdminFieldList
        Get
            Dim fields As New ArrayList
            If context.Item.IsAdminable Then
                fields.Add(New PortalFieldInteger(context.Item, "ImageWidth", ViewAppearanceImageWidth, 8, False, False))
                fields.Add(New PortalFieldInteger(context.Item, "ImageHeight", ViewAppearanceImageHeight, 8, False, False))
                fields.Add(New PortalField(context.Item, "BackgroundColor", ViewAppearanceBackgroundColor, 20, False, False))
                ' The image must be cached for the data page to find it, so only the duration and
                ' scope of caching are offered.
                Dim imageCache As New PortalHelper.Cache(context, CacheName, ViewCache, True)
                imageCache.AddAdminFields(fields)
            End If
            Return fields
        End Get
    End Property

    Public Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
        Return False
    End Function

    ''' <summary>
    ''' The map name is per pane item and data item, so several panes on a page keep apart.
    ''' </summary>
    Public ReadOnly Property MapName() As String
        Get
            Return PortalHelper.PaneID("map", PaneContext.Item, PaneContext.DataItem)
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached image, composing and caching it first on a miss. cacheId receives the
    ''' key the data and map pages look it up by.
    ''' </summary>
    Public Function GetLayeredImage(ByRef cacheId As String) As LayeredImage
        Dim imageCache As New PortalHelper.Cache(PaneContext, CacheName, ViewCache, True)
        Dim result As LayeredImage = Nothing
        ' The cache id adds the data item itself, so the context id leaves it out.
        cacheId = imageCache.CacheID(GetType(LayeredImage), PaneContext.UniqueID(True))
        If Not PortalHelper.Cache.CheckObjectCache(cacheId, result) Then
            Dim dependancies As New ArrayList
            result = Compose(dependancies)
            imageCache.CacheObject(cacheId, result, Nothing, dependancies)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Draws the layers onto a bitmap of ImageWidth x ImageHeight (default 400 x 300) filled with
    ''' BackgroundColor (default transparent), and builds the map from their areas.
    ''' </summary>
    Protected Function Compose(ByVal dependancies As ArrayList) As LayeredImage
        Dim width As Integer = PaneContext.Item.ItemSettings.GetIntSetting("ImageWidth", 400)
        Dim height As Integer = PaneContext.Item.ItemSettings.GetIntSetting("ImageHeight", 300)
        Dim areas As New ArrayList
        Dim bmp As New Bitmap(width, height, PixelFormat.Format32bppArgb)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
        Try
            g.Clear(PortalHelper.SafeColor(PaneContext.Item.Value("BackgroundColor"), Color.Transparent))
            Dim rc As New RenderContext
            rc.Graphics = g
            rc.DataContext = PaneContext
            rc.CurrentRect = New RectangleF(0, 0, width, height)
            rc.Dependancies = dependancies
            RenderLayers(rc, PaneContext.Item, rc.CurrentRect, areas)
        Finally
            g.Dispose()
        End Try

        Dim result As New LayeredImage
        result.BuildTime = Date.Now
        result.ContentType = "image/png"
        Dim ms As New MemoryStream
        bmp.Save(ms, ImageFormat.Png)
        bmp.Dispose()
        result.ImageFile = ms.ToArray()
        result.Map = "<map name=""" & MapName & """ id=""" & MapName & """>" & String.Join("", CType(areas.ToArray(GetType(String)), String())) & "</map>"
        Return result
    End Function

    ''' <summary>
    ''' Renders the children of parentItem in their sort order, each child's own children right
    ''' after it, relative to it. Children whose control is no layer are skipped.
    ''' </summary>
    Private Sub RenderLayers(ByVal rc As RenderContext, ByVal parentItem As IPortalItem, ByVal parentRect As RectangleF, ByVal areas As ArrayList)
        Dim layers As New ArrayList(parentItem.Children(PortalItemState.Active))
        layers.Sort()
        rc.PrevRect = parentRect
        For Each layerItem As IPortalItem In layers
            Dim layerContext As New PortalData.DataContext(PaneContext, layerItem, PaneContext.DataItem, Nothing)
            Dim layer As Object = PortalItemHelper.LoadControl(layerContext, Nothing, Page)
            If TypeOf layer Is IPortalLayeredImageLayer Then
                rc.ParentRect = parentRect
                Dim layerRect As RectangleF = parentRect
                ' The rectangle is taken before rendering: an image layer releases its picture
                ' when it has drawn it.
                If TypeOf layer Is IPortalLayeredImageSizeableLayer Then
                    layerRect = CType(layer, IPortalLayeredImageSizeableLayer).BoundingRect(rc)
                    ' Later layers lie on top, and the first matching area of a map wins.
                    areas.Insert(0, MapArea(layerContext, layerRect))
                ElseIf TypeOf layer Is IPortalLayeredImagePositionableLayer Then
                    layerRect = New RectangleF(CType(layer, IPortalLayeredImagePositionableLayer).Position(rc), SizeF.Empty)
                End If
                CType(layer, IPortalLayeredImageLayer).RenderLayer(rc)
                If layerItem.HasChildren Then
                    RenderLayers(rc, layerItem, layerRect, areas)
                End If
                rc.PrevRect = layerRect
            End If
        Next
    End Sub

    ''' <summary>
    ''' A rectangle area titled with the layer's title; it links to the layer's Click action
    ''' when one is set.
    ''' </summary>
    Private Function MapArea(ByVal layerContext As PortalData.DataContext, ByVal r As RectangleF) As String
        Dim sb As New StringBuilder
        Dim clickAction As New PortalAction("Click", FieldGroups.ActionClick)
        Dim title As String = HttpUtility.HtmlAttributeEncode(layerContext.Item.Title)
        sb.AppendFormat("<area shape=""rect"" coords=""{0},{1},{2},{3}"" alt=""{4}"" title=""{4}""", CInt(r.Left), CInt(r.Top), CInt(r.Right), CInt(r.Bottom), title)
        If clickAction.ActionExists(layerContext) Then
            sb.AppendFormat(" href=""{0}""", HttpUtility.HtmlAttributeEncode(layerContext.Site.BuildUrlToItemAction(layerContext, clickAction)))
        Else
            sb.Append(" nohref=""nohref""")
        End If
        sb.Append(" />")
        Return sb.ToString()
    End Function

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        Dim cacheId As String = Nothing
        Dim image As LayeredImage = GetLayeredImage(cacheId)
        writer.AddAttribute(HtmlTextWriterAttribute.Src, "PortalLayeredImagePaneData.aspx?id=" & HttpUtility.UrlEncode(cacheId))
        writer.AddAttribute("usemap", "#" & MapName)
        writer.AddAttribute(HtmlTextWriterAttribute.Alt, PaneContext.Item.Title)
        writer.AddAttribute(HtmlTextWriterAttribute.Border, "0")
        writer.RenderBeginTag(HtmlTextWriterTag.Img)
        writer.RenderEndTag()
        writer.Write(image.Map)
    End Sub

End Class
