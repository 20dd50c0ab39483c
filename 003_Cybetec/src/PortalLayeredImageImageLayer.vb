' Draws an image layer for the layered-image pane, loading its picture from a byte-array data
' field, a URL or a file, and sizing it from the item's Width and Height settings. The Image
' property loads the picture once into m_image and reuses it. Size and RenderLayer both read it,
' so a Size call before rendering leaves the bitmap cached for RenderLayer, which disposes it and
' clears the field after drawing. GetAdminFieldList builds editor fields whose setting names (Url,
' Filename, ImageDataField, PreserveAspect, TiledX, TiledY) are the keys the other members read
' back.
Imports Cybetec.Portal

Public Class PortalLayeredImageImageLayer
    Inherits PortalLayeredImageSizeableLayer

    ''' <summary>
    ''' The content descriptors attach to the base class's Content subgroup, and the option
    ''' descriptors attach to its Options subgroup.
    ''' </summary>
    Public Shared LayerContentUrl As New FieldDescriptor(LayerContent, "URL", 100)
    Public Shared LayerContentFilename As New FieldDescriptor(LayerContent, "Filename", 100)
    Public Shared LayerOptionsPreserveAspect As New FieldDescriptor(LayerOptions, "Preserve Aspect", 100)
    Public Shared LayerOptionsTiledHorizontally As New FieldDescriptor(LayerOptions, "Tiled Horizontally", 100)
    Public Shared LayerOptionsTiledVertically As New FieldDescriptor(LayerOptions, "Tiled Vertically", 100)
    Public Shared DataValuesImageContentRaw As New FieldDescriptor(FieldGroups.DataValues, "Raw Image Data", 100)

    ''' <summary>
    ''' Holds the bitmap loaded by Image until RenderLayer disposes it; while it is Nothing, the
    ''' next Image call loads the picture again.
    ''' </summary>
    Private m_image As Image

    Public Overrides ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As System.Collections.ArrayList
        Get
            ' Starts from the base list, so the pane Order field comes before this layer's own
            ' fields whenever the base adds it.
            Dim result As ArrayList = MyBase.GetAdminFieldList(context)

            ' URL/Filename
            PortalData.DataCollection.CreateScriptableChoice(result, PaneContext.Item, "Url", LayerContentUrl, context, False, Nothing, False)
            Dim Filename As New PortalFieldFilename(PaneContext.Item, "Filename", LayerContentFilename, context, 0, False, False)
            Filename.Options = PortalFieldFilename.DisplayOptions.CommaSeparated Or PortalFieldFilename.DisplayOptions.CustomSeparated2 Or PortalFieldFilename.DisplayOptions.LinkInline
            result.Add(Filename)
            ' Lets the editor name a setting on the data item whose byte-array value the Image
            ' property decodes before it tries the URL or the file.
            PortalData.DataCollection.CreateFieldSettingChoice(result, PaneContext.Item, "ImageDataField", DataValuesImageContentRaw, context, False, False, True, False, True, True)

            ' Options
            result.Add(New PortalFieldBoolean(PaneContext.Item, "PreserveAspect", LayerOptionsPreserveAspect, False, False, Nothing))
            result.Add(New PortalFieldBoolean(PaneContext.Item, "TiledX", LayerOptionsTiledHorizontally, False, False, Nothing))
            result.Add(New PortalFieldBoolean(PaneContext.Item, "TiledY", LayerOptionsTiledVertically, False, False, Nothing))

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Draws the background, then the image tiled or stretched into the contents rectangle, then
    ''' the border; with no image, only the background is drawn.
    ''' </summary>
    Public Overrides Sub RenderLayer(ByVal rc As PortalLayeredImagePane.RenderContext)
        Dim Image As Image = Me.Image(rc)
        Dim Contents As RectangleF = ContentsRect(rc)
        Dim TiledX As Boolean = Me.PaneContext.Item.ItemSettings.GetBooleanSetting("TiledX", False)
        Dim TiledY As Boolean = Me.PaneContext.Item.ItemSettings.GetBooleanSetting("TiledY", False)
        ' Without tiling, one tile covers the whole contents rectangle, so the image is stretched
        ' to fit it; tiling switches that axis to the image's own pixel size.
        Dim TileSize As New SizeF(Contents.Width, Contents.Height)
        Dim TileCountX As Integer = 1
        Dim TileCountY As Integer = 1

        RenderBackground(rc)

        If Not Image Is Nothing Then
            If TiledX Then
                ' Ceiling division gives enough tiles to cover the width: contents 250 wide and an
                ' image 100 wide give (250 + 99) \ 100 = 3 tiles, and the clip below crops the
                ' last one.
                TileCountX = (Contents.Width + Image.Width - 1) \ Image.Width
                TileSize.Width = Image.Width
            End If

            If TiledY Then
                TileCountY = (Contents.Height + Image.Height - 1) \ Image.Height
                TileSize.Height = Image.Height
            End If

            ' Saving the state before clipping lets Restore undo the clip, so the border and later
            ' layers are not limited to this rectangle.
            Dim SaveState As Drawing2D.GraphicsState = rc.Graphics.Save()
            rc.Graphics.SetClip(Contents, Drawing2D.CombineMode.Intersect)

            Dim x, y As Integer
            For x = 0 To TileCountX - 1
                For y = 0 To TileCountY - 1
                    Dim src As New RectangleF(0, 0, Image.Width, Image.Height)
                    Dim dst As New RectangleF(Contents.Left + (x * TileSize.Width), Contents.Top + (y * TileSize.Height), TileSize.Width, TileSize.Height)
                    rc.Graphics.DrawImage(Image, dst, src, GraphicsUnit.Pixel)
                Next
            Next

            rc.Graphics.Restore(SaveState)

            RenderBorder(rc)

            ' Releases the bitmap after each render, so the next Size or RenderLayer call reloads
            ' it from its source.
            m_image.Dispose()
            m_image = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Loads the picture on first use, trying the data item's image data field first, then the Url
    ''' setting, then the Filename setting; any exception is swallowed and leaves the result
    ''' Nothing.
    ''' </summary>
    Private ReadOnly Property Image(ByVal RenderContext As PortalLayeredImagePane.RenderContext) As Image
        Get
            If m_image Is Nothing Then
                ' If an image data field is specified, pull the image data out and use
                ' it for the contents of the image.
                Dim ImageDataField As String = PaneContext.Item("ImageDataField")
                If ImageDataField <> "" Then
                    If RenderContext.DataContext.DataItem IsNot Nothing Then
                        Dim ImageData As Object = Nothing
                        ' Only a byte-array value is decoded; any other setting type falls through
                        ' to the URL and file sources.
                        If RenderContext.DataContext.DataItem.ItemSettings.FindSetting(ImageDataField, ImageData, True, Nothing) AndAlso TypeOf (ImageData) Is Byte() Then
                            Dim StartOffset As Integer = 0
                            Dim ImageDataStream As IO.Stream = Nothing
                            Try
                                ' When the data begins with this four-byte signature, the first 78
                                ' bytes are skipped before decoding.
                                If ImageData.Length > 4 AndAlso ImageData(0) = &H15 AndAlso ImageData(1) = &H1C AndAlso ImageData(2) = &H2F AndAlso ImageData(3) = &H0 Then
                                    StartOffset = 78
                                End If
                                ImageDataStream = New IO.MemoryStream(ImageData, StartOffset, ImageData.length - StartOffset)
                                ' Copying into a new Bitmap detaches the result from the memory
                                ' stream, which the Finally block then closes.
                                Using Loaded As New Bitmap(ImageDataStream)
                                    m_image = New Bitmap(Loaded)
                                End Using
                            Catch ex As Exception
                                ' Just ignore it
                            Finally
                                If ImageDataStream IsNot Nothing Then ImageDataStream.Close()
                            End Try

                        End If
                    End If

                End If
            End If

            ' Reached when no data field is set, there is no data item, or decoding failed.
            If m_image Is Nothing Then
                Dim FileUrl As String = ""
                Try
                    ' Both settings are scripted values evaluated against the current data
                    ' context, so they can differ per data item.
                    Dim Url As String = PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item("Url"), RenderContext.DataContext, Nothing, Nothing, Nothing)
                    Dim Filename As String = PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item("Filename"), RenderContext.DataContext, Nothing, Nothing, Nothing)

                    ' A resource URL is resolved to a local path and handled as a file, and Url is
                    ' cleared so the web fetch is skipped.
                    If Url <> "" AndAlso PortalFile.ResourceUrl.IsResourceUrl(Url) Then
                        Dim ResourceUrlObj As New PortalFile.ResourceUrl(RenderContext.DataContext.Site.siteInfo, Url, Nothing)
                        Filename = ResourceUrlObj.LocalPath(RenderContext.DataContext)
                        Url = ""
                    End If

                    ' A non-empty Url wins over Filename; only the file branch records a render
                    ' dependency.
                    If Url <> "" Then
                        ' Fetch image into a temporary stream
                        Dim client As New System.Net.WebClient
                        Try
                            Dim ImageStream As IO.Stream = client.OpenRead(Url)
                            Try
                                Using Loaded As Image = System.Drawing.Image.FromStream(ImageStream)
                                    ' As with the data field, the copy lets the network stream be
                                    ' closed once loading ends.
                                    m_image = New Bitmap(Loaded)
                                End Using
                            Finally
                                ImageStream.Close()
                            End Try
                        Finally
                            client.Dispose()
                            client = Nothing
                        End Try
                    Else
                        If PortalFile.ResourceUrl.IsResourceUrl(Filename) Then
                            Dim ResourceUrlObj As New PortalFile.ResourceUrl(RenderContext.DataContext.Site.siteInfo, Filename, Nothing)
                            FileUrl = ResourceUrlObj.LocalPath(RenderContext.DataContext)
                        Else
                            FileUrl = Filename
                        End If

                        ' The path is recorded as a dependency even when the file does not exist.
                        If FileUrl <> "" Then RenderContext.Dependancies.Add(FileUrl)
                        If IO.File.Exists(FileUrl) Then
                            Dim ImageStream As IO.Stream = New IO.FileStream(FileUrl, IO.FileMode.Open, IO.FileAccess.Read)
                            Try
                                Using Loaded As Image = System.Drawing.Image.FromStream(ImageStream)
                                    m_image = New Bitmap(Loaded)
                                End Using
                            Finally
                                ImageStream.Close()
                            End Try
                        End If
                    End If
                Catch ex As Exception
                End Try

            End If

            Return m_image
        End Get
    End Property

    ''' <summary>
    ''' Returns the layer size including margins. A Width or Height setting is the outer size, so
    ''' twice the margin is taken off for the contents and added back at the end. With no image, the
    ''' contents are 1 by 1.
    ''' </summary>
    Public Overrides ReadOnly Property Size(ByVal rc As PortalLayeredImagePane.RenderContext) As System.Drawing.SizeF
        Get
            Dim image As Image = Me.Image(rc)

            Dim HasWidth, HasHeight As Boolean
            Dim SettingValue As Object = Nothing

            Dim Margins As SizeF = Me.Margins(rc)
            Dim ContentWidth As Double = 1
            Dim ContentHeight As Double = 1
            If Not image Is Nothing Then
                If PaneContext.Item.ItemSettings.FindSetting("Width", SettingValue, True, Nothing) AndAlso SettingValue <> "" Then
                    ContentWidth = PortalHelper.SafeCDouble(SettingValue, image.Width) - (Margins.Width * 2)
                    HasWidth = True
                Else
                    ContentWidth = image.Width
                End If
                If PaneContext.Item.ItemSettings.FindSetting("Height", SettingValue, True, Nothing) AndAlso SettingValue <> "" Then
                    ContentHeight = PortalHelper.SafeCDouble(SettingValue, image.Height) - (Margins.Height * 2)
                    HasHeight = True
                Else
                    ContentHeight = image.Height
                End If

                ' Aspect is only kept when at least one dimension is set explicitly; otherwise the
                ' image's own size is used unchanged.
                Dim PreserveAspect As Boolean = PaneContext.Item.ItemSettings.GetBooleanSetting("PreserveAspect", False) And (HasWidth Or HasHeight)
                If PreserveAspect Then
                    ' Scales from the height when only Height is set, or when both are set and the
                    ' height is the tighter fit. Example: a 200x100 image with Width 120 and
                    ' Height 100 and no margins gives 100*200 = 20000, which is not below 120*100
                    ' = 12000, so it scales from the width: height = 100*120 \ 200 = 60, giving
                    ' 120 by 60.
                    If Not HasWidth OrElse HasWidth And HasHeight And (ContentHeight * image.Width) < (ContentWidth * image.Height) Then
                        ' scale to fit height
                        ContentWidth = ((image.Width * ContentHeight) \ IIf(image.Height = 0, 1, image.Height))
                    Else
                        ' scale to fit width
                        ContentHeight = ((image.Height * ContentWidth) \ IIf(image.Width = 0, 1, image.Width))
                    End If
                End If

                ' It expects us to return the size including margins and borders
            End If

            Return New SizeF(ContentWidth + (Margins.Width * 2), ContentHeight + (Margins.Height * 2))
        End Get
    End Property


End Class
