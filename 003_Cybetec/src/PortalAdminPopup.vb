' Renders a popup as a table with a draggable title row, an optional actions row, a body row with
' an optional icon, and an optional footer row. CreateChildControls places each of the three
' templates in its own TemplateOwner placeholder, and RenderContents writes each placeholder into
' its own row. The close link either hides the popup in client script or posts back "close", which
' raises Close. When DeferRender is true, normal rendering writes nothing, and the owner must call
' RenderNow later, as PopupContentsSite does.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' A simple UI popup container.
''' </summary>
Public Class PortalAdminPopup
    Inherits System.Web.UI.WebControls.CompositeControl
    Implements IPostBackEventHandler, IPortalDeferedRenderCtrl

#Region "RaisePostBackEvent"

    ''' <summary>
    ''' Raised only from a postback whose argument is "close", as sent by the close link when
    ''' ClientVisible is false.
    ''' </summary>
    Public Event Close(ByVal sender As Object, ByVal args As System.EventArgs)

    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        ' Any event argument other than "close" is ignored.
        Select Case eventArgument
            Case "close"
                RaiseEvent close(me, system.EventArgs.Empty)
        End Select

    End Sub
#End Region

#Region "Render"

    Private m_clientVisible As Boolean = True
    Property ClientVisible() As Boolean
        Get
            Return m_clientVisible
        End Get
        Set(ByVal Value As Boolean)
            m_clientVisible = Value
        End Set
    End Property


    Public Overrides Sub RenderBeginTag(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' When ClientVisible is true, the table is rendered hidden and moved off-screen to left
        ' -1000px. Otherwise it is placed at left 200px and top 60px, and width and height are
        ' added only when they were set.
        If Me.ClientVisible Then
            writer.AddStyleAttribute(HtmlTextWriterStyle.Visibility, "hidden")
            writer.AddStyleAttribute(HtmlTextWriterStyle.Left, "-1000px")
        Else
            writer.AddStyleAttribute("left", "200px")
            writer.AddStyleAttribute("top", "60px")
            If Me.Width <> Unit.Empty Then
                writer.AddStyleAttribute("width", Me.Width.ToString())
            End If
            If Me.Height <> Unit.Empty Then
                writer.AddStyleAttribute("height", Me.Height.ToString())
            End If
        End If
        ' Attributes added before the base call are applied to the table tag that
        ' MyBase.RenderBeginTag writes.
        writer.AddAttribute("class", "admin_popup")
        MyBase.RenderBeginTag(writer)
    End Sub

    Public Overrides Sub RenderEndTag(ByVal writer As System.Web.UI.HtmlTextWriter)
        MyBase.RenderEndTag(writer)
    End Sub

    Protected Overrides ReadOnly Property TagKey() As System.Web.UI.HtmlTextWriterTag
        Get
            ' The outer tag is a table, so RenderContents writes tr and td elements straight into
            ' it.
            Return HtmlTextWriterTag.Table
        End Get

    End Property

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        ' Builds the template children during Load, so they exist before postback events are
        ' raised.
        EnsureChildControls()
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub RenderContents(ByVal writer As System.Web.UI.HtmlTextWriter)
        writer.RenderBeginTag("tr")

        Dim TitleId As String
        writer.AddAttribute("class", "admin_popup_title")
        writer.AddAttribute("colspan", "2")
        ' The title cell's id comes from the popup's ClientID, and the same id is passed to
        ' plp_DragPane so the drag starts from this cell.
        TitleId = Me.ClientID & "_title"
        writer.AddAttribute("id", TitleId)

        Dim onMouseDown As String
        onMouseDown = "plp_DragPane('" & TitleId & "');"

        writer.AddAttribute("onmousedown", onMouseDown)
        writer.RenderBeginTag("td")

        ' When ClientVisible is true, the link hides the popup in script with PLP_HIDE. When it is
        ' false, the link posts back "close" to RaisePostBackEvent.
        writer.AddAttribute("href", IIf(Me.ClientVisible, _
            "javascript:plp_ShowPopup( paj_getElementByID('" & Me.ClientID & "'), null, PLP_HIDE );", _
            "javascript:" & page.ClientScript.GetPostBackEventReference(Me, "close") & ";"))
        writer.RenderBeginTag("a")
        writer.AddAttribute("align", "right")
        writer.AddAttribute("alt", "Hide")
        writer.AddAttribute("src", "Styles/Standard/Layout/Icons/exit.gif")
        writer.RenderBeginTag("img")
        writer.RenderEndTag() ' img
        writer.RenderEndTag() ' a

        ' The title text follows the close icon inside the same title cell.
        writer.Write(Title)
        writer.RenderEndTag()
        writer.RenderEndTag() 'tr

        ' The actions row exists only if ActionsTemplate was set when the children were created.
        If m_actionsowner IsNot Nothing Then
            writer.RenderBeginTag("tr")
            writer.AddAttribute("class", "admin_popup_subtitle")
            writer.AddAttribute("colspan", "2")
            writer.RenderBeginTag("td")
            m_actionsowner.RenderControl(writer)
            writer.RenderEndTag() 'td
            writer.RenderEndTag() ' tr
        End If

        writer.RenderBeginTag("tr")
        ' With an icon, the body row has an icon cell plus a body cell. Without one, the colspan
        ' added at the else branch applies to the next td, so the body cell spans both columns.
        If IconSrc <> "" Then
            writer.AddAttribute("class", "admin_popup_body")
            writer.AddAttribute("valign", "top")
            writer.RenderBeginTag("td")

            writer.AddAttribute("src", IconSrc)
            writer.RenderBeginTag("img")
            writer.RenderEndTag() ' img
            writer.RenderEndTag() 'td
        Else
            writer.AddAttribute("colspan", "2")
        End If
        writer.AddAttribute("class", "admin_popup_body")
        writer.AddAttribute("valign", "top")
        writer.RenderBeginTag("td")
        ' The body owner is always created in CreateChildControls, so this test only skips
        ' rendering before the children exist.
        If m_owner IsNot Nothing Then
            ' The body is wrapped in a div that scrolls vertically and fills the cell's height.
            writer.AddStyleAttribute("overflow-y", "auto")
            writer.AddStyleAttribute("height", "100%")
            writer.RenderBeginTag("div")
            m_owner.RenderControl(writer)
            writer.RenderEndTag() 'div
        End If
        writer.RenderEndTag() 'td
        writer.RenderEndTag() 'tr

        If m_footerowner IsNot Nothing Then
            writer.RenderBeginTag("tr")
            writer.AddAttribute("class", "admin_popup_footer")
            writer.AddAttribute("colspan", "2")
            writer.RenderBeginTag("td")
            m_footerowner.RenderControl(writer)
            writer.RenderEndTag() 'td
            writer.RenderEndTag() ' tr
        End If

    End Sub

    ''' <summary>
    ''' Backs DeferRender and defaults to False, so the popup renders normally unless told
    ''' otherwise.
    ''' </summary>
    Private m_deferedRender As Boolean
    ''' <summary>
    ''' When set to true, this control will not render as usual, it will wait for RenderNow method to be called
    ''' </summary>
    Public Property DeferRender() As Boolean Implements IPortalDeferedRenderCtrl.DeferRender
        Get
            Return m_deferedRender
        End Get
        Set(ByVal value As Boolean)
            m_deferedRender = value
        End Set
    End Property


    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' Writes nothing, so the popup appears only if something calls RenderNow later.
        If DeferRender Then
            Return ' wait for later...
        End If

        MyBase.Render(writer)
    End Sub

    Public Sub RenderNow(ByVal writer As System.Web.UI.HtmlTextWriter) Implements IPortalDeferedRenderCtrl.RenderNow
        ' Calls the base Render directly, which skips the DeferRender check above.
        MyBase.Render(writer)
    End Sub

#End Region

#Region "Properties"
    Overridable Property IconSrc() As String

        Get
            ' Kept in ViewState. An unset value reads as an empty string, so the IconSrc <> ""
            ' test in RenderContents treats unset as no icon.
            Dim s As String = ViewState("IconSrc")
            If s Is Nothing Then
                Return String.Empty
            Else
                Return (s)
            End If
        End Get

        Set(ByVal value As String)
            ViewState("IconSrc") = value
        End Set

    End Property

    Overridable Property Title() As String

        Get
            ' Kept in ViewState, with an empty string when unset.
            Dim s As String = ViewState("Title")
            If s Is Nothing Then
                Return String.Empty
            Else
                Return (s)
            End If
        End Get

        Set(ByVal Value As String)
            ViewState("Title") = Value
        End Set

    End Property

#End Region

#Region "Sub controls"
    ''' <summary>
    ''' The body placeholder is always created, while the actions and footer placeholders exist only
    ''' when their templates do.
    ''' </summary>
    Private m_owner As TemplateOwner = Nothing
    ReadOnly Property Owner() As TemplateOwner
        Get
            Return m_owner
        End Get
    End Property

    Private m_template As ITemplate = Nothing
    <Browsable(False)> _
    <PersistenceMode(PersistenceMode.InnerProperty)> _
        <DefaultValue(GetType(ITemplate), "")> _
        <Description("Control template")> _
        <TemplateContainer(GetType(PortalAdminPopup))> _
        Overridable Property Template() As ITemplate
        Get
            Return m_template
        End Get
        Set(ByVal Value As ITemplate)
            m_template = Value
        End Set
    End Property

    Private m_actionsowner As TemplateOwner = Nothing
    ReadOnly Property ActionsOwner() As TemplateOwner
        Get
            Return m_actionsowner
        End Get
    End Property

    Private m_actionsTemplate As ITemplate = Nothing
    <Browsable(False)> _
        <PersistenceMode(PersistenceMode.InnerProperty)> _
        <DefaultValue(GetType(ITemplate), "")> _
        <Description("Actions Area template")> _
        <TemplateContainer(GetType(PortalAdminPopup))> _
        Overridable Property ActionsTemplate() As ITemplate
        Get
            Return m_actionsTemplate
        End Get
        Set(ByVal Value As ITemplate)
            m_actionsTemplate = Value
        End Set
    End Property

    Private m_footerowner As TemplateOwner = Nothing
    ReadOnly Property FooterOwner() As TemplateOwner
        Get
            Return Me.m_footerowner
        End Get
    End Property

    Private m_footerTemplate As ITemplate = Nothing
    <Browsable(False)> _
        <PersistenceMode(PersistenceMode.InnerProperty)> _
        <DefaultValue(GetType(ITemplate), "")> _
        <Description("Footer Area template")> _
        <TemplateContainer(GetType(PortalAdminPopup))> _
        Overridable Property FooterTemplate() As ITemplate
        Get
            Return Me.m_footerTemplate
        End Get
        Set(ByVal value As ITemplate)
            Me.m_footerTemplate = value
        End Set
    End Property

    Protected Overrides Sub CreateChildControls()
        ' Clearing first lets a rebuild started from DataBind replace the children instead of
        ' adding to them.
        Controls.Clear()

        m_owner = New TemplateOwner
        If Template IsNot Nothing Then
            Template.InstantiateIn(Owner)
        End If
        ' The fixed IDs "body", "actions" and "footer" give the template controls stable names
        ' within the popup.
        m_owner.ID = "body"
        Controls.Add(Owner)

        ' The actions and footer owners are created only when their templates are present, so
        ' RenderContents can test these fields for Nothing.
        If ActionsTemplate IsNot Nothing Then
            m_actionsowner = New TemplateOwner
            ActionsTemplate.InstantiateIn(Me.ActionsOwner)
            m_actionsowner.ID = "actions"
            Controls.Add(Me.ActionsOwner)
        End If
        If FooterTemplate IsNot Nothing Then
            m_footerowner = New TemplateOwner
            FooterTemplate.InstantiateIn(FooterOwner)
            m_footerowner.ID = "footer"
            Controls.Add(FooterOwner)
        End If

    End Sub

    Public Overrides Sub DataBind()
        ' Rebuilds the children from the templates and marks them as created, so
        ' EnsureChildControls does not build them again. The base call then binds the new
        ' children.
        CreateChildControls()
        ChildControlsCreated = True
        MyBase.DataBind()
    End Sub

#End Region


End Class


#Region "TemplateOwner"
''' <summary>
''' A plain PlaceHolder used as the container that each template is instantiated into.
''' </summary>
Public Class TemplateOwner
    Inherits PlaceHolder

End Class

#End Region
