' Renders a clickable image with optional text and turns the resulting postback into a Click
' event. While enabled, it renders an a element whose onclick posts back through the page's client
' script, optionally after a browser confirm. While disabled, it renders a span with no href or
' onclick. The postback reference is registered for event validation, and RaisePostBackEvent
' checks it.
Imports System.ComponentModel
Imports System.Web.UI
Public Class WrappedImageButton
    Inherits Web.UI.WebControls.WebControl
    Implements System.Web.UI.IPostBackEventHandler

    ''' <summary>
    ''' Text, ImageUrl and ConfirmText are held in plain fields rather than view state, so they must
    ''' be set on each request.
    ''' </summary>
    Public Sub New()
        Me.EnableViewState = False
    End Sub

    ''' <summary>
    ''' Base attributes render first; href and onclick are added only while the control is enabled.
    ''' </summary>
    Protected Overrides Sub AddAttributesToRender(ByVal writer As System.Web.UI.HtmlTextWriter)
        MyBase.AddAttributesToRender(writer)

        If Me.Enabled Then
            writer.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:void(0);")
            If Me.ConfirmText <> "" Then
                ' Backslashes, single quotes and line breaks are escaped so the text stays inside the
                ' quoted script string.
                ' "return false" keeps the href from being followed, and the postback runs only if
                ' the user confirms.
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "if( window.confirm('" + PortalHelper.EscapeJSLiteral(Me.ConfirmText) + "')) " + Me.Page.ClientScript.GetPostBackEventReference(Me, Nothing, True) + "; return false;")
            Else
                ' "return false" stops the href from being followed once the postback has started.
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick, Me.Page.ClientScript.GetPostBackEventReference(Me, Nothing, True) + "; return false;")
            End If
        End If
    End Sub

    ''' <summary>
    ''' A disabled button renders as a span, so it has no link behavior.
    ''' </summary>
    Protected Overrides ReadOnly Property TagKey() As System.Web.UI.HtmlTextWriterTag
        Get
            If Me.Enabled Then Return HtmlTextWriterTag.A Else Return HtmlTextWriterTag.Span
        End Get
    End Property

    ''' <summary>
    ''' The inner span "inner" holds an img "img" when ImageUrl is set and a font "text" when Text
    ''' is set. A non-breaking space separates the two only when both are present.
    ''' </summary>
    Protected Overrides Sub RenderContents(ByVal writer As System.Web.UI.HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "inner")
        writer.RenderBeginTag(HtmlTextWriterTag.Span)

        If Me.ImageUrl <> "" Then
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "img")
            writer.AddAttribute(HtmlTextWriterAttribute.Src, Me.ImageUrl)
            writer.RenderBeginTag(HtmlTextWriterTag.Img)
            writer.RenderEndTag()
        End If
        If Me.Text <> "" Then
            If Me.ImageUrl <> "" Then
                writer.Write("&nbsp;")
            End If
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "text")
            writer.RenderBeginTag(HtmlTextWriterTag.Font)
            writer.Write(Me.Text)
            writer.RenderEndTag()
        End If

        writer.RenderEndTag()
    End Sub

    Private m_text As String
    Public Property Text() As String
        Get
            Return Me.m_text
        End Get
        Set(ByVal Value As String)
            Me.m_text = Value
        End Set
    End Property
    Private m_imageUrl As String
    Public Property ImageUrl() As String
        Get
            Return Me.m_imageUrl
        End Get
        Set(ByVal Value As String)
            Me.m_imageUrl = Value
        End Set
    End Property
    Private m_confirmText As String
    Public Property ConfirmText() As String
        Get
            Return Me.m_confirmText
        End Get
        Set(ByVal Value As String)
            Me.m_confirmText = Value
        End Set
    End Property

    Public Event Click(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Every validated postback aimed at this control raises Click. The event argument is otherwise ignored.
    ''' </summary>
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
        ' ASP.NET throws when the postback was not registered at render time, so Click is not
        ' raised for it.
        Me.Page.ClientScript.ValidateEvent(Me.UniqueID, eventArgument)
        RaiseEvent Click(Me, EventArgs.Empty)
    End Sub
End Class
