' Renders text as an HTML span and/or link that can post the page back and raise a Click event on
' the server. Value and Text survive postbacks in view state. Render optionally wraps the text in
' a fixed-width span when Width is positive, and in a link when Clickable is set. When that link
' is clicked, the page posts back and RaisePostBackEvent calls OnClick, which raises Click.
Imports System.Web.UI

Public Class ClickableLabel
    Inherits Control
    Implements IPostBackEventHandler

    ''' <summary>
    ''' Plain fields, not kept in view state, so they must be set again on every request before
    ''' rendering.
    ''' </summary>
    Public Clickable As Boolean = False
    Public Width As Integer = 0

    ''' <summary>
    ''' Not saved in view state, unlike Value and Text.
    ''' </summary>
    Protected m_tooltip As String = Nothing
    Public Property ToolTip() As String
        Get
            Return m_tooltip
        End Get
        Set(ByVal value As String)
            m_tooltip = value
        End Set
    End Property

    Protected m_value As Object = Nothing
    Public Property Value() As Object
        Get
            Return m_value
        End Get
        Set(ByVal value As Object)
            m_value = value
        End Set
    End Property

    Protected m_text As String = String.Empty
    Public Property Text() As String
        Get
            Return m_text
        End Get
        Set(ByVal value As String)
            m_text = value
        End Set
    End Property
    Public Event Click(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Sub New()
        MyBase.New()
        MyBase.EnableViewState = True
    End Sub

    Protected Overridable Sub OnClick(ByVal e As System.EventArgs)
        RaiseEvent Click(Me, e)
    End Sub

    ''' <summary>
    ''' The event argument is ignored, because the postback reference is built with Nothing as its
    ''' argument.
    ''' </summary>
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent

        OnClick(System.EventArgs.Empty)

    End Sub

    ''' <summary>
    ''' The slot order here (base state, Value, Text) must match the order LoadViewState reads back.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Dim state As New Triplet
        state.First = MyBase.SaveViewState
        state.Second = Me.Value
        state.Third = Me.Text
        Return state
    End Function

    ''' <summary>
    ''' Assumes the object is the Triplet produced by SaveViewState; any other object makes
    ''' DirectCast throw.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal viewstate As Object)
        Dim state As Triplet = DirectCast(viewstate, Triplet)
        MyBase.LoadViewState(state.First)
        Me.Value = state.Second
        Me.Text = state.Third
    End Sub

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        If Me.Width > 0 Then
            writer.WriteBeginTag("span")
            ' One extra ex is added to the width, so Width 10 gives "width:11ex;overflow:hidden;".
            writer.WriteAttribute("style", String.Format("width:{0}ex;overflow:hidden;", (Me.Width + 1)))
            If ToolTip <> "" Then
                writer.WriteAttribute("title", Replace(ToolTip, """", "&quot;"))
            End If
            writer.Write(HtmlTextWriter.TagRightChar)
        End If
        If Me.Clickable Then
            writer.WriteBeginTag("a")
            writer.WriteAttribute("id", Me.ClientID)
            ' Appending "return false;" after the postback script stops the browser from following
            ' the href.
            writer.WriteAttribute("onclick", Me.Page.ClientScript.GetPostBackEventReference(Me, Nothing) & "; return false;")
            writer.WriteAttribute("href", "javascript:void(0);")
            writer.Write(HtmlTextWriter.TagRightChar)
        End If
        writer.Write(Me.Text)
        If Me.Clickable Then
            writer.WriteEndTag("a")
        End If
        If Me.Width > 0 Then
            writer.WriteEndTag("span")
        End If

    End Sub
End Class
