' Displays a list of notices as read-only HTML inside the field layout. The inner control holds
' the notice list and the data context given at creation. When rendered, it lets each notice write
' its own markup in list order. The field has no value, always reports itself disabled and writes
' nothing on Update.
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PortalFieldNotices
    Inherits PortalFieldBase

	Private Class NoticeLabel
		Inherits Control

		Private m_notices As List(Of PortalNotice)
		Private m_context As PortalData.DataContext

		Public Sub New(ByVal notices As List(Of PortalNotice), ByVal context As PortalData.DataContext)
			m_notices = notices
			m_context = context
		End Sub

		Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

			' An empty list renders nothing.
			For Each n As PortalNotice In m_notices
				n.RenderHTML(writer, m_context)
			Next
		End Sub
	End Class

    Private ctrl As NoticeLabel
    Private m_notices As List(Of PortalNotice)

    Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal notices As List(Of PortalNotice), ByVal description As FieldDescriptor, Optional ByVal clickable As Boolean = False)
        MyBase.New(_item, _settingName, description)
		m_notices = notices
    End Sub

    Public Overrides Function CreateControl(ByVal p As Page, ByVal preventAsync As Boolean) As Control
        If (ctrl Is Nothing) Then
			' Context is captured when the control is first built; later calls return the same
			' control.
			ctrl = New NoticeLabel(m_notices, Context)
            ctrl.ID = ControlID
            ' Output is regenerated from the notices at each render, so no view state is kept.
            ctrl.EnableViewState = False
        End If
        Return ctrl
    End Function

    Public Overrides Sub DataBind()
        MyBase.DataBind()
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
            Return Nothing
        End Get
        Set(ByVal Value As Object)
        End Set
    End Property

End Class
