' Shows a stored setting as plain read-only text. DataBind sets the label text on every bind,
' either from the item's stored value or, when there is no item, from the field title. Value reads
' the setting directly. The field reports itself disabled and writes nothing on Update.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PortalFieldTextReadOnly
    Inherits PortalFieldBase

    Public ctrl As System.Web.UI.WebControls.Label

	Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal description As FieldDescriptor, Optional ByVal clickable As Boolean = False)
		MyBase.New(_item, _settingName, description)
	End Sub
    Public Overrides Function CreateControl(ByVal p As Page, ByVal preventAsync As Boolean) As Control
        If (ctrl Is Nothing) Then
            ctrl = New Label
            ctrl.ID = ControlID
            ' The text is set again at each bind, so no view state is kept.
            ctrl.EnableViewState = False
            ctrl.ToolTip = Hint
            Me.FieldClass = "field_static"
        End If
        Return ctrl
    End Function

    Public Overrides Sub DataBind()
        MyBase.DataBind()
        If ctrl Is Nothing Then Exit Sub

        If Item Is Nothing Then
            ctrl.Text = FormattedValue(Me.Title)
        Else
            ctrl.Text = FormattedValue(ReadValue(""))
        End If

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
            ' Reads the stored setting rather than the label text.
            Return ReadValue("")
        End Get
        Set(ByVal Value As Object)
        End Set
    End Property

End Class
