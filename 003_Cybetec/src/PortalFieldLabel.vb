' Shows a stored setting as static, optionally clickable text. The raw value and its formatted
' display are kept together on the label: the Value setter stores the value and renders it through
' FormattedValue. DataBind feeds the label the stored setting, with Text as the default. The field
' reports itself disabled and its Update writes nothing, so it never changes the setting.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PortalFieldLabel
    Inherits PortalFieldBase

    Public ctrl As ClickableLabel
    Public Text As String
    Public Clickable As Boolean = False

    Public Sub New(ByVal item As IPortalItem, ByVal settingName As String, ByVal labelText As String, ByVal description As FieldDescriptor, Optional ByVal clickable As Boolean = False, Optional ByVal width As Integer = 0)
        MyBase.New(item, settingName, description)
        Me.PreferInline = True
        Me.Text = labelText
        Me.Clickable = clickable
        ' A width of 0 keeps the base class width.
        If width <> 0 Then Me.Width = width
    End Sub

    Public Overrides Function CreateControl(ByVal p As Page, ByVal preventAsync As Boolean) As Control
        If (ctrl Is Nothing) Then
            ctrl = New ClickableLabel
            AddHandler ctrl.Click, AddressOf OnClick
            ctrl.Text = Me.FormattedValue(Me.Text)
            ctrl.ID = ControlID
            ctrl.Width = Width
			ctrl.Clickable = Clickable
            If (Me.Clickable) Then
                ' Only clickable labels are registered for a full postback.
                If (preventAsync) Then ScriptManager.GetCurrent(p).RegisterPostBackControl(ctrl)
            End If
            ' Labels kept fresh are rebound on each request and so skip view state.
            ctrl.EnableViewState = Not KeepDisabledDataFresh
            ctrl.ToolTip = Hint
            Me.FieldClass = "field_static"

        End If
        Return ctrl
    End Function

    Public Overrides Sub DataBind()
        MyBase.DataBind()
        ' The label text serves as the fallback when no value is stored.
        Me.Value = ReadValue(Me.Text)
    End Sub

    Public Overrides Property Enabled() As Object
        Set(ByVal value As Object)
        End Set
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub Update()
        If ctrl Is Nothing Then Exit Sub
    End Sub

    Public Overrides Property Value() As Object
        Get
            If Not ctrl Is Nothing Then
                ' Returns the raw value, not the formatted text.
                Return ctrl.Value
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As Object)
            If Not (ctrl Is Nothing) Then
                ctrl.Value = Value
                ctrl.Text = Me.FormattedValue(Value)
            End If
        End Set
    End Property
   
End Class
