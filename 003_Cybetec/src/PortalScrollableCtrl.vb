' Renders a div container that can scroll horizontally, vertically or both, and keeps its scroll
' position across postbacks. When scrolling is on, RenderBeginTag writes a hidden input just
' before the div. AddAttributesToRender gives the div an onscroll handler that copies "left,top"
' into that input, and registers a startup script that restores the saved offsets. On the next
' request LoadPostData reads the pair back into ScrollValueX and ScrollValueY. The input's name is
' the control's UniqueID, which is the key ASP.NET passes to LoadPostData.
Imports System.Web.UI
Imports System.ComponentModel
Imports System.Web.UI.WebControls

<ParseChildren(False)> Public Class PortalScrollableCtrl
    Inherits WebControl
    Implements IPostBackDataHandler, INamingContainer

    ''' <summary>
    ''' Whether each axis scrolls. With both off, no hidden input, script or overflow style is
    ''' produced.
    ''' </summary>
    Dim m_scrollX As Boolean = False
    Dim m_scrollY As Boolean = False
    ''' <summary>
    ''' Scroll offsets in pixels, written into the hidden input and restored on load. An offset of 0
    ''' emits no restore statement for that axis.
    ''' </summary>
    Dim m_scrollValueX As Integer = 0
    Dim m_scrollValueY As Integer = 0

    Public Property ScrollX() As Boolean
        Get
            Return m_scrollX
        End Get
        Set(ByVal value As Boolean)
            m_scrollX = value
        End Set
    End Property

    Public Property ScrollY() As Boolean
        Get
            Return m_scrollY
        End Get
        Set(ByVal value As Boolean)
            m_scrollY = value
        End Set
    End Property

    Public Property ScrollValueX() As Integer
        Get
            Return m_scrollValueX
        End Get
        Set(ByVal value As Integer)
            m_scrollValueX = value
        End Set
    End Property
    Public Property ScrollValueY() As Integer
        Get
            Return m_scrollValueY
        End Get
        Set(ByVal value As Integer)
            m_scrollValueY = value
        End Set
    End Property


    Protected Overrides ReadOnly Property TagKey() As System.Web.UI.HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Div
        End Get
    End Property

    ''' <summary>
    ''' Width and height default to 100% when not set.
    ''' </summary>
    Protected Overrides Sub AddAttributesToRender(ByVal writer As System.Web.UI.HtmlTextWriter)
        If Me.Width.IsEmpty Then
            writer.AddStyleAttribute("width", "100%")
        Else
            writer.AddStyleAttribute("width", Me.Width.ToString)
        End If
        If Me.Height.IsEmpty Then
            writer.AddStyleAttribute("height", "100%")
        Else
            writer.AddStyleAttribute("height", Me.Height.ToString)
        End If

        ' startScript restores the saved offsets and onScrollScript builds the handler that saves
        ' them. For ScrollY only, the handler writes '0'+','+scrollTop; for ScrollX only, it
        ' writes scrollLeft+',0'. Either way the input value always has two comma-separated parts.
        Dim startScript As New System.Text.StringBuilder()
        Dim onScrollScript As New System.Text.StringBuilder()
        If Me.ScrollX Or Me.ScrollY Then

            onScrollScript.Append("paj_getElementByID('")
            onScrollScript.Append(Me.ClientID)
            onScrollScript.Append("').value=")
            If Me.ScrollX Then
                writer.AddStyleAttribute("overflow-x", "auto")
                If ScrollValueX <> 0 Then
                    startScript.Append("paj_getElementByID('")
                    startScript.Append(Me.ClientID)
                    ' nextSibling reaches the scrolled div because RenderBeginTag writes the
                    ' hidden input immediately before it. Example: ScrollValueX 120 emits
                    ' nextSibling.scrollLeft=120;.
                    startScript.Append("').nextSibling.scrollLeft=")
                    startScript.Append(ScrollValueX.ToString())
                    startScript.Append(";")
                    startScript.Append(ControlChars.NewLine)
                End If
                onScrollScript.Append("event.srcElement.scrollLeft.toString()")
            Else
                writer.AddStyleAttribute("overflow-x", "visible")
                onScrollScript.Append("'0'")
            End If
            If Me.ScrollY Then
                writer.AddStyleAttribute("overflow-y", "auto")
                If ScrollValueY <> 0 Then
                    startScript.Append("paj_getElementByID('")
                    startScript.Append(Me.ClientID)
                    startScript.Append("').nextSibling.scrollTop=")
                    startScript.Append(ScrollValueY.ToString())
                    startScript.Append(";")

                    startScript.Append(ControlChars.NewLine)
                End If
                onScrollScript.Append("+','+event.srcElement.scrollTop.toString();")
            Else
                writer.AddStyleAttribute("overflow-y", "visible")
                onScrollScript.Append("+',0';")
            End If
            onScrollScript.Append("return true;")
            ' Keyed by UniqueID so each instance registers its own script. It is registered even
            ' when startScript is empty.
            Page.ClientScript.RegisterStartupScript(Me.GetType(), Me.UniqueID, startScript.ToString(), True)
            writer.AddAttribute("onscroll", onScrollScript.ToString())

            ' Base attributes such as CssClass are added only inside this branch, so a
            ' non-scrolling control renders just width and height.
            MyBase.AddAttributesToRender(writer)

        End If

    End Sub

    Public Overrides Sub RenderBeginTag(ByVal writer As System.Web.UI.HtmlTextWriter)
        If Me.ScrollX Or Me.ScrollY Then
            writer.WriteBeginTag("input")
            writer.WriteAttribute("type", "hidden")
            writer.WriteAttribute("id", Me.ClientID)
            writer.WriteAttribute("name", Me.UniqueID)
            ' Example: offsets 120 and 0 render value="120,0", the same format the onscroll
            ' handler writes.
            writer.WriteAttribute("value", CType(Me.ScrollValueX, String) & "," & CType(Me.ScrollValueY, String))
            writer.Write(" />")
        End If
        MyBase.RenderBeginTag(writer)
    End Sub

    ''' <summary>
    ''' Splits the posted "x,y" pair: "35,7" sets X to 35 and Y to 7, each part converted with 0
    ''' passed as the fallback. A value that does not split into exactly two parts leaves both
    ''' offsets as they were. Returning False means ASP.NET never calls RaisePostDataChangedEvent
    ''' for this control.
    ''' </summary>
    Public Overridable Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements System.Web.UI.IPostBackDataHandler.LoadPostData
        Dim value As String = postCollection.Item(postDataKey)
        Dim values As String() = value.Split(","c)
        If values.Length = 2 Then
            ScrollValueX = PortalHelper.SafeCInt(values(0), 0)
            ScrollValueY = PortalHelper.SafeCInt(values(1), 0)
        End If
        Return False
    End Function

    Public Overridable Sub RaisePostDataChangedEvent() Implements System.Web.UI.IPostBackDataHandler.RaisePostDataChangedEvent

    End Sub
End Class
