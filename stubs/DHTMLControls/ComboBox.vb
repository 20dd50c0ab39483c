' Stand-in for DHTMLControls.ComboBox, a third-party ASP.NET control (an editable drop-down list) that no
' package registry serves: a text box for any value beside a list of choices that fills it; the text box
' posts the value back.
Imports System.Collections.Specialized
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace DHTMLControls

    Public Class ComboBox
        Inherits WebControl
        Implements IPostBackDataHandler

        Private ReadOnly m_items As New ListItemCollection()

        ''' <summary>Raised on postback when the posted value differs from the previous one.</summary>
        Public Event ServerChange As EventHandler
        ''' <summary>Raised at the end of Load, the place to fill Items when they are not kept in view state.</summary>
        Public Event AfterLoad As EventHandler

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Span)
        End Sub

        Public ReadOnly Property Items() As ListItemCollection
            Get
                Return m_items
            End Get
        End Property

        Public Property Value() As String
            Get
                Return If(CStr(ViewState("Value")), "")
            End Get
            Set(ByVal value As String)
                ViewState("Value") = value
            End Set
        End Property

        ''' <summary>Posts the page back as soon as the value changes.</summary>
        Public Property AutoPostBack() As Boolean
            Get
                Return If(ViewState("AutoPostBack"), False)
            End Get
            Set(ByVal value As Boolean)
                ViewState("AutoPostBack") = value
            End Set
        End Property

        ''' <summary>Only the values of the items are accepted: the text box is read-only and other posted values are ignored.</summary>
        Public Property AutoValidate() As Boolean
            Get
                Return If(ViewState("AutoValidate"), False)
            End Get
            Set(ByVal value As Boolean)
                ViewState("AutoValidate") = value
            End Set
        End Property

        ''' <summary>Rows the list shows; 0 or 1 is a drop-down list.</summary>
        Public Property Size() As Integer
            Get
                Return If(ViewState("Size"), 0)
            End Get
            Set(ByVal value As Integer)
                ViewState("Size") = value
            End Set
        End Property

        ''' <summary>Whether Items are kept in view state (set it before the control loads).</summary>
        Public Property EnableViewStateStorageOfItems() As Boolean = True

        ''' <summary>Combo boxes with the same key in one request share one list: one without items
        ''' of its own shows the items of the last one that has some.</summary>
        Public Property SharedValuesKey() As String

        Private Function ShownItems() As ListItemCollection
            If String.IsNullOrEmpty(SharedValuesKey) OrElse Context Is Nothing Then Return m_items
            Dim key As String = "DHTMLControls.ComboBox:" & SharedValuesKey
            If m_items.Count > 0 Then
                Context.Items(key) = m_items
                Return m_items
            End If
            Return If(TryCast(Context.Items(key), ListItemCollection), m_items)
        End Function

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            RaiseEvent AfterLoad(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnServerChange(ByVal e As EventArgs)
            RaiseEvent ServerChange(Me, e)
        End Sub

        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim posted As String = postCollection(postDataKey)
            If posted Is Nothing OrElse posted = Value Then Return False
            If AutoValidate AndAlso ShownItems().FindByValue(posted) Is Nothing Then Return False
            Value = posted
            Return True
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            OnServerChange(EventArgs.Empty)
        End Sub

        Protected Overrides Sub TrackViewState()
            MyBase.TrackViewState()
            If EnableViewStateStorageOfItems Then CType(m_items, IStateManager).TrackViewState()
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Dim own As Object = MyBase.SaveViewState()
            Dim items As Object = If(EnableViewStateStorageOfItems, CType(m_items, IStateManager).SaveViewState(), Nothing)
            If own Is Nothing AndAlso items Is Nothing Then Return Nothing
            Return New Pair(own, items)
        End Function

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            Dim state As Pair = TryCast(savedState, Pair)
            If state Is Nothing Then Return
            MyBase.LoadViewState(state.First)
            If state.Second IsNot Nothing Then CType(m_items, IStateManager).LoadViewState(state.Second)
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            Dim postBack As String = ""
            If AutoPostBack AndAlso Page IsNot Nothing Then postBack = Page.ClientScript.GetPostBackEventReference(Me, "") & ";"
            Dim textID As String = ClientID & "_text"

            writer.AddAttribute(HtmlTextWriterAttribute.Type, "text")
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            writer.AddAttribute(HtmlTextWriterAttribute.Id, textID)
            writer.AddAttribute(HtmlTextWriterAttribute.Value, Value)
            If AutoValidate Then writer.AddAttribute(HtmlTextWriterAttribute.ReadOnly, "readonly")
            If Not IsEnabled Then writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
            If postBack <> "" Then writer.AddAttribute(HtmlTextWriterAttribute.Onchange, postBack)
            writer.RenderBeginTag(HtmlTextWriterTag.Input)
            writer.RenderEndTag()

            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID & "_list")
            If Size > 1 Then writer.AddAttribute(HtmlTextWriterAttribute.Size, Size.ToString())
            If Not IsEnabled Then writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
            writer.AddAttribute(HtmlTextWriterAttribute.Onchange, "document.getElementById('" & textID & "').value=this.value;" & postBack)
            writer.RenderBeginTag(HtmlTextWriterTag.Select)
            Dim selectedOne As Boolean = False
            For Each li As ListItem In ShownItems()
                writer.WriteBeginTag("option")
                writer.WriteAttribute("value", li.Value, True)
                If Not selectedOne AndAlso li.Value = Value Then
                    writer.WriteAttribute("selected", "selected")
                    selectedOne = True
                End If
                writer.Write(HtmlTextWriter.TagRightChar)
                writer.WriteEncodedText(li.Text)
                writer.WriteEndTag("option")
            Next
            writer.RenderEndTag()
        End Sub
    End Class

End Namespace
