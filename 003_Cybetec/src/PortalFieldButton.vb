' Shows portal fields as image buttons. Each field builds one WrappedImageButton the first time it
' is needed, and turns that control's postback Click into its own Click event, which carries the
' item, the field and the setting name as the command name. The image, enabled state and CSS class
' are set when the control is created and set again in PreRender, so a change to Enabled later in
' the request still reaches the markup. The buttons hold no value, so binding and saving do
' nothing. Subclasses add a button that changes page, a plain handler button and a button whose
' click runs a named script function.
Imports System.Web.UI
''' <summary>
''' Carries the data of one button click. CommandName is the field's setting name, so one handler
''' can serve several buttons and tell them apart.
''' </summary>
Public Class PortalActionButtonClickEventArgs
    Public CommandName As String

    Public Item As IPortalItem
    Public Field As PortalFieldBase
End Class

Public Class PortalFieldButton
    Inherits PortalFieldBase

    ''' <summary>
    ''' VB treats Nothing and "" as equal, so a missing or empty confirmText keeps the default
    ''' prompt. confirm must be True for any prompt to show. When a handler is given, it is attached
    ''' to Click before the control exists.
    ''' </summary>
    Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal description As FieldDescriptor, ByVal _buttonImage As String, ByVal handler As ClickEventHandler, Optional ByVal confirm As Boolean = False, Optional ByVal confirmText As String = Nothing)
        MyBase.New(_item, _settingName, description)
        Me.PreferInline = True

        Me.ImageURL = _buttonImage
        Me.m_confirm = confirm
        If confirmText <> "" Then Me.m_confirmText = confirmText
        If handler IsNot Nothing Then AddHandler Me.Click, handler
    End Sub
    ''' <summary>
    ''' Same as the first overload, plus an image that is shown while the field is disabled.
    ''' </summary>
    Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal description As FieldDescriptor, ByVal _buttonImage As String, ByVal _buttonImageDisabled As String, ByVal handler As ClickEventHandler, Optional ByVal confirm As Boolean = False, Optional ByVal confirmText As String = Nothing)
        MyBase.New(_item, _settingName, description)
        Me.PreferInline = True

        Me.ImageURL = _buttonImage
        Me.ImageURLDisabled = _buttonImageDisabled
        Me.m_confirm = confirm
        If confirmText <> "" Then Me.m_confirmText = confirmText
        If handler IsNot Nothing Then AddHandler Me.Click, handler
    End Sub
    Public ImageURL As String
    Public ImageURLDisabled As String

    ''' <summary>
    ''' Copied into the control's ConfirmText only when CreateControl first builds it, so a change
    ''' after that has no effect.
    ''' </summary>
    Public m_confirm As Boolean = False
    Public m_confirmText As String = "Are you sure?"

    ''' <summary>
    ''' Gives the specific control on the page
    ''' </summary>
    Public WithEvents ctrl As WrappedImageButton

    ''' <summary>
    ''' Raised by OnClick for each click postback from ctrl. The sender is the field, not the
    ''' control.
    ''' </summary>
    Public Event Click(ByVal sender As Object, ByVal e As PortalActionButtonClickEventArgs)
    ''' <summary>
    ''' Handles ctrl.Click and is attached once in CreateControl.
    ''' </summary>
    Protected Sub OnClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim args As New PortalActionButtonClickEventArgs
        args.Field = Me
        args.Item = Item
        args.CommandName = SettingName

        RaiseEvent Click(Me, args)
    End Sub

    ''' <summary>
    ''' Base name of the control's class. "_active" or "_inactive" is appended according to Enabled,
    ''' so the default becomes "but_default_active" or "but_default_inactive".
    ''' </summary>
    Private m_cssclass As String = "but_default"
    Public Property CssClass() As String
        Get
            Return Me.m_cssclass
        End Get
        Set(ByVal Value As String)
            Me.m_cssclass = Value
        End Set
    End Property
    ''' <summary>
    ''' Example: with Enabled False and ImageURLDisabled "off.gif", the control shows off.gif with
    ''' class "but_default_inactive". With Enabled False and no disabled image, ImageURL is kept.
    ''' </summary>
    Protected Overridable Sub Ctrl_PreRender(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.Enabled And ImageURLDisabled <> "" Then
            ctrl.ImageUrl = ImageURLDisabled
        Else
            ctrl.ImageUrl = ImageURL
        End If

        ctrl.Enabled = Me.Enabled
        ctrl.CssClass = CssClass & IIf(Me.Enabled, "_active", "_inactive")
    End Sub

    ''' <summary>
    ''' Builds the control only on the first call, so handlers are attached once and later calls
    ''' return the same instance. With preventAsync, the button is registered with the page's
    ''' ScriptManager as a full postback control, so its clicks are not sent as partial updates.
    ''' </summary>
    Public Overrides Function CreateControl(ByVal p As System.Web.UI.Page, ByVal preventAsync As Boolean) As System.Web.UI.Control
        If ctrl Is Nothing Then
            ctrl = New WrappedImageButton
            ctrl.ImageUrl = ImageURL
            ctrl.ID = ControlID

            AddHandler ctrl.PreRender, AddressOf Ctrl_PreRender
            AddHandler ctrl.Click, AddressOf OnClick
            If preventAsync Then ScriptManager.GetCurrent(p).RegisterPostBackControl(ctrl)

            ctrl.Enabled = Me.Enabled
            ' View state is off, so these settings come from this code and not from posted state.
            ctrl.EnableViewState = False
            ctrl.ToolTip = Hint
            If m_confirm Then
                ctrl.ConfirmText = m_confirmText
            End If
            FieldClass = "field_btn"
            ctrl.CssClass = CssClass & IIf(Me.Enabled, "_active", "_inactive")
        End If
        Return ctrl
    End Function

    Public Overrides Sub DataBind()
        MyBase.DataBind()
    End Sub

    ''' <summary>
    ''' Buttons store nothing: saving writes nothing, and Value always reads Nothing and ignores
    ''' writes.
    ''' </summary>
    Public Overrides Sub Update()

    End Sub

    Public Overrides Property Value() As Object
        Get
            Return Nothing
        End Get
        Set(ByVal Value As Object)
        End Set
    End Property
End Class

''' <summary>
''' A button whose click calls the script function named by the action and passes it the element.
''' </summary>
Public Class PortalFieldClientSideButton
    Inherits PortalFieldActionButton

    Private m_action As String
    ''' <summary>
    ''' Leaves the item, setting, descriptor, image and action unset.
    ''' </summary>
    Public Sub New()
        MyBase.New(Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' The second image argument is not passed on to the base constructor.
    ''' </summary>
    Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal description As FieldDescriptor, ByVal _buttonImage As String, ByVal _buttonImageDisabled As String, ByVal _action As String)
        MyBase.New(_item, _settingName, description, _buttonImage, Nothing)
        m_action = _action
    End Sub

    ''' <summary>
    ''' Unlike the base class, this attaches neither OnClick nor Ctrl_PreRender. The server Click
    ''' event and the disabled image and class switch therefore do not come from this control.
    ''' </summary>
    Public Overrides Function CreateControl(ByVal p As System.Web.UI.Page, ByVal preventAsync As Boolean) As System.Web.UI.Control
        If ctrl Is Nothing Then
            ctrl = New WrappedImageButton
            ctrl.ImageUrl = ImageURL
            ctrl.ID = ControlID

            ctrl.Attributes("Title") = Me.Title
            ctrl.Enabled = Enabled
            ctrl.EnableViewState = False
            ctrl.ToolTip = Hint
            If preventAsync Then ScriptManager.GetCurrent(p).RegisterPostBackControl(ctrl)
            FieldClass = "field_btn"
        End If
        Return ctrl
    End Function

    ''' <summary>
    ''' Example: with the action "openPicker", the onclick reads "javascript:openPicker(this);
    ''' return false;".
    ''' </summary>
    Protected Sub Ctrl_PreRender2(ByVal sender As Object, ByVal e As EventArgs) Handles ctrl.PreRender
        ctrl.Attributes.Add("onclick", "javascript:" & m_action & "(this); return false;")
    End Sub
End Class

''' <summary>
''' A button with a fixed ellipsis image that moves the portal to pageName when clicked.
''' </summary>
Public Class PortalFieldShowPageButton
    Inherits PortalFieldButton

    Protected pageName As String

    Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal description As FieldDescriptor, ByVal _pageName As String)
        ' Five arguments select the overload whose fifth parameter is the handler. Passing Nothing
        ' attaches none, and OnFieldClick is attached on the next line.
        MyBase.New(_item, _settingName, description, "Styles/Standard/Icons/ellipses.gif", Nothing)
        AddHandler Me.Click, AddressOf OnFieldClick
        Me.pageName = _pageName
    End Sub

    Public Sub OnFieldClick(ByVal sender As Object, ByVal e As PortalActionButtonClickEventArgs)
        ' The page changes only when the hosting page implements IPortalSite; otherwise the click
        ' does nothing.
        If TypeOf ctrl.Page Is IPortalSite Then
            CType(ctrl.Page, IPortalSite).ChangePage(pageName, Nothing, PortalNavigateOptions.Normal)
        End If
    End Sub
End Class

''' <summary>
''' A plain button that forwards to the single-image constructor together with its handler.
''' </summary>
Public Class PortalFieldActionButton
    Inherits PortalFieldButton

    Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal description As FieldDescriptor, ByVal _buttonImage As String, ByVal handler As ClickEventHandler)
        MyBase.New(_item, _settingName, description, _buttonImage, handler)
    End Sub
End Class
