' Draws a text layer: a scripted message in a set font, color, wrap mode and alignment, inside the
' contents area of a sizeable layer. Size measures the text to give the layer's size whenever
' Width or Height is not numeric. RenderLayer measures again inside the contents rectangle to
' place the text vertically, then draws the background, the text and the border. Font and text are
' built once per instance and cached, so they reflect the first render context.
Imports System.Drawing
Imports Cybetec.Framework.UI
Imports System.Web.UI.HtmlControls
Imports Cybetec.PortalScript
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class PortalLayeredImageTextLayer
  Inherits PortalLayeredImageSizeableLayer

  Public Shared LayerOptionsText As FieldDescriptor = New FieldDescriptor(LayerOptions, "Text", 10)
  Public Shared LayerOptionsFontFamily As FieldDescriptor = New FieldDescriptor(LayerOptions, "Font Family", 20)
  Public Shared LayerOptionsFontColor As FieldDescriptor = New FieldDescriptor(LayerOptions, "Font Color", 30)
  Public Shared LayerOptionsFontSize As FieldDescriptor = New FieldDescriptor(LayerOptions, "Font Size", 40)
  Public Shared LayerOptionsFontBold As FieldDescriptor = New FieldDescriptor(LayerOptions, "Font Bold", 50)
  Public Shared LayerOptionsFontItalic As FieldDescriptor = New FieldDescriptor(LayerOptions, "Font Italic", 51)
  Public Shared LayerOptionsFontUnderline As FieldDescriptor = New FieldDescriptor(LayerOptions, "Font Underline", 52)
  Public Shared LayerOptionsNoWrap As FieldDescriptor = New FieldDescriptor(LayerOptions, "No text wrap", 60)
  Public Shared LayerOptionsTextHorzAlign As FieldDescriptor = New FieldDescriptor(LayerOptions, "Text Horz. Alignment", 70)
  Public Shared LayerOptionsTextVertAlign As FieldDescriptor = New FieldDescriptor(LayerOptions, "Text Vert. Alignment", 75)

  ''' <summary>
  ''' The Font and Text properties fill these on first read; nothing here clears them, so one
  ''' instance keeps one font and one message.
  ''' </summary>
  Private m_font As Font = Nothing
  Private m_text As String = Nothing

  ''' <summary>
  ''' Adds the message script, font settings, wrap flag and both alignment choices after the
  ''' inherited size, border and click fields. StringFormat and RenderLayer look for the stored
  ''' near, center and far values.
  ''' </summary>
  Default Public Overrides ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As System.Collections.ArrayList
    Get
      Dim adminFieldList As ArrayList = MyBase.GetAdminFieldList(context)
      PortalData.DataCollection.CreateScriptableChoice(adminFieldList, context.Item, "Message", LayerOptionsText, context, False, Nothing, False)
      adminFieldList.Add(New PortalField(context.Item, "Font", LayerOptionsFontFamily, 20, False, False))
      adminFieldList.Add(New PortalField(context.Item, "Color", LayerOptionsFontColor, 20, False, False))
      adminFieldList.Add(New PortalFieldNumeric(context.Item, "FontSize", LayerOptionsFontSize, 8, False, False))
      adminFieldList.Add(New PortalFieldBoolean(context.Item, "FontBold", LayerOptionsFontBold, False, False, Nothing))
      adminFieldList.Add(New PortalFieldBoolean(context.Item, "FontItalic", LayerOptionsFontItalic, False, False, Nothing))
      adminFieldList.Add(New PortalFieldBoolean(context.Item, "FontUnderline", LayerOptionsFontUnderline, False, False, Nothing))
      adminFieldList.Add(New PortalFieldBoolean(context.Item, "NoWrap", LayerOptionsNoWrap, False, False, Nothing))

      Dim chooserField As PortalFieldChoice

      chooserField = New PortalFieldChoice(context.Item, "TextAlignX", LayerOptionsTextHorzAlign, False, False)
      chooserField.AddItem("Left", "near", False)
      chooserField.AddItem("Center", "center", False)
      chooserField.AddItem("Right", "far", False)
      adminFieldList.Add(chooserField)
      chooserField = New PortalFieldChoice(context.Item, "TextAlignY", LayerOptionsTextVertAlign, False, False)
      chooserField.AddItem("Top", "near", False)
      chooserField.AddItem("Center", "center", False)
      chooserField.AddItem("Bottom", "far", False)
      adminFieldList.Add(chooserField)

      Return adminFieldList
    End Get
  End Property

  ''' <summary>
  ''' Each read builds a new StringFormat. Only horizontal alignment is set here; RenderLayer
  ''' applies vertical alignment through the text rectangle it computes.
  ''' </summary>
  Private ReadOnly Property StringFormat() As System.Drawing.StringFormat
    Get
      Dim result As New System.Drawing.StringFormat()
      Dim alignX As String


      ' When NoWrap is off the flags are 0, which keeps the default wrapping.
      result.FormatFlags = CInt(IIf(PaneContext.Item.ItemSettings.GetBooleanSetting( _
        "NoWrap", False), StringFormatFlags.NoWrap, 0))
      alignX = PaneContext.Item.Value("TextAlignX")
      Select Case alignX
        Case "center"
          result.Alignment = StringAlignment.Center
        Case "far"
          result.Alignment = StringAlignment.Far
        Case Else
          ' Any other value, including an unset one, aligns the text left.
          result.Alignment = StringAlignment.Near
      End Select


      Return result
    End Get
  End Property
  ''' <summary>
  ''' The size is in pixels and defaults to 12. Style flags are combined with Or, so bold and italic
  ''' together give Bold Or Italic.
  ''' </summary>
  Private ReadOnly Property Font(ByVal rc As PortalLayeredImagePane.RenderContext) As Font
    Get
      If m_font Is Nothing Then
        m_font = New Font(PaneContext.Item.Value("Font").ToString, CSng(PaneContext.Item.ItemSettings.GetNumericSetting("FontSize", 12)), CInt(CInt( _
          IIf(PaneContext.Item.ItemSettings.GetBooleanSetting("FontBold", False), FontStyle.Bold, 0)) Or CInt( _
          IIf(PaneContext.Item.ItemSettings.GetBooleanSetting("FontUnderline", False), FontStyle.Underline, 0)) Or CInt( _
          IIf(PaneContext.Item.ItemSettings.GetBooleanSetting("FontItalic", False), FontStyle.Italic, 0))), GraphicsUnit.Pixel)
      End If

      Return m_font
    End Get
  End Property
  Private ReadOnly Property Text(ByVal rc As PortalLayeredImagePane.RenderContext) As String
    Get
      ' Nothing marks the text as not yet evaluated, so an empty string result is cached as well.
      If m_text Is Nothing Then
        m_text = PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("Message"), rc.DataContext, Nothing, Nothing, Nothing)
      End If
      Return m_text
    End Get
  End Property

  ''' <summary>
  ''' RenderBackground runs before the text is drawn and RenderBorder after it, so the border is
  ''' painted over the text.
  ''' </summary>
  Public Overrides Sub RenderLayer(ByVal rc As PortalLayeredImagePane.RenderContext)
    Dim layerBrush As New SolidBrush(PortalHelper.SafeColor(PaneContext.Item.Value("Color"), Color.Black))
    Dim contentsArea As RectangleF = Me.ContentsRect(rc)
    Dim textValue As String = Me.Text(rc)
    Dim textFont As Font = Me.Font(rc)
    Dim textFormat As System.Drawing.StringFormat = Me.StringFormat
    ' Measuring within the contents area makes the wrapping match the drawn width; only the far
    ' and center cases use the measured height.
    Dim textSize As SizeF = rc.Graphics.MeasureString(textValue, textFont, New SizeF(contentsArea.Width, contentsArea.Height), textFormat)
    Dim textRect As RectangleF
    ' Example: with contents at Y 10, 100 high, and text 30 high, far puts the text at Y 80 and
    ' center at Y 45; any other value uses the whole contents area.
    Select Case PaneContext.Item.Value("TextAlignY")
      Case "far"
        textRect = New RectangleF(contentsArea.X, contentsArea.Y + contentsArea.Height - textSize.Height, contentsArea.Width, textSize.Height)
      Case "center"
        textRect = New RectangleF(contentsArea.X, CSng(contentsArea.Y + (contentsArea.Height - textSize.Height) / 2), contentsArea.Width, textSize.Height)
      Case Else
        textRect = New RectangleF(contentsArea.X, contentsArea.Y, contentsArea.Width, contentsArea.Height)
    End Select


    RenderBackground(rc)
    rc.Graphics.DrawString(textValue, textFont, layerBrush, textRect, textFormat)
    layerBrush.Dispose()
    textFormat.Dispose()
    RenderBorder(rc)
  End Sub
  ''' <summary>
  ''' A Width or Height stored on the item that converts to a number wins, read as stored without
  ''' script evaluation. Otherwise that dimension is the measured text plus a margin on both sides,
  ''' rounded up. Calling Margins may trigger DetermineSizes, which calls back here through
  ''' BoundingRect once the margins are set.
  ''' </summary>
  Public Overrides ReadOnly Property Size(ByVal rc As PortalLayeredImagePane.RenderContext) As System.Drawing.SizeF
    Get
      Dim textValue As String
      Dim layerMargins As SizeF
      Dim textFont As Font
      Dim maxSize As Double
      Dim layerSize As SizeF

      textValue = Me.Text(rc)
      layerMargins = Me.Margins(rc)
      textFont = Me.Font(rc)
      ' A positive Width, minus both margins, caps the wrap width; for example, Width 200 with
      ' margin 3 wraps at 194. A positive Height caps the measured area the same way.
      maxSize = PaneContext.Item.ItemSettings.GetNumericSetting("Width", 0)
      If maxSize > 0 Then
        maxSize -= layerMargins.Width * 2
        Dim maxSizeH As Double = PaneContext.Item.ItemSettings.GetNumericSetting("Height", 0)
        If maxSizeH > 0 Then
          maxSizeH -= layerMargins.Height * 2
          layerSize = rc.Graphics.MeasureString(textValue, textFont, New SizeF(maxSize, maxSizeH), Me.StringFormat)
        Else
          layerSize = rc.Graphics.MeasureString(textValue, textFont, CInt(maxSize), Me.StringFormat)
        End If
      Else
        ' With no positive Width, the text wraps at the full width of the current rectangle, and
        ' the margins are not subtracted.
        layerSize = rc.Graphics.MeasureString(textValue, textFont, CInt(rc.CurrentRect.Width), Me.StringFormat)
      End If
      ' Example: text measuring 87.4 by 15 with margin 3 gives 94 by 21, unless Width or Height
      ' converts to a number.
      layerSize = New SizeF( _
        CSng(PortalHelper.SafeCDouble(PaneContext.Item.Value("Width"), Math.Ceiling(layerSize.Width + layerMargins.Width * 2))), CSng(PortalHelper.SafeCDouble(PaneContext.Item.Value( _
          "Height"), Math.Ceiling(layerSize.Height + layerMargins.Height * 2))))

      Return layerSize
    End Get
  End Property

End Class
