' Wraps PortalPagesDump in a 370 by 400 pixel admin popup titled "Pages". CreateChildControls
' installs two templates before the base builds its children. The body holds the page table, whose
' Command events the popup raises again as its own. The actions area holds an "Add Page" link that
' raises Command with name "Add" and no argument. Listeners therefore handle Select, Admin and Add
' through the one Command event.
Imports System.Web.UI.WebControls

Public Class PortalPagesDumpPopup
	Inherits PortalAdminPopup

	Private m_paneContext As PortalData.DataContext

	Public Property PaneContext As PortalData.DataContext
		Get
			Return m_paneContext
		End Get
		Set(value As PortalData.DataContext)
			m_paneContext = value
		End Set
	End Property

	Public Sub New()
		Me.Title = "Pages"
		Me.IconSrc = "Styles/Standard/Layout/Icons/Big/documents.gif"
		ClientVisible = True
		Height = System.Web.UI.WebControls.Unit.Pixel(400)
		Width = System.Web.UI.WebControls.Unit.Pixel(370)
	End Sub

	Protected Overrides Sub CreateChildControls()
		Template = New System.Web.UI.CompiledTemplateBuilder(AddressOf CreateTemplate)
		ActionsTemplate = New System.Web.UI.CompiledTemplateBuilder(AddressOf CreateActionsTemplate)
		MyBase.CreateChildControls()
	End Sub

	Public Sub CreateTemplate(parent As System.Web.UI.Control)
		Dim pages As New PortalPagesDump
		' The context is copied when the template runs, so PaneContext should be set before child
		' controls are created.
		pages.PaneContext = PaneContext
		pages.ID = "pd"
		AddHandler pages.Command, AddressOf OnCommand
		parent.Controls.Add(pages)
	End Sub

	Public Sub CreateActionsTemplate(parent As System.Web.UI.Control)
		Dim addButton As New LinkButton()
		addButton.ID = "AddButton"
		AddHandler addButton.Click, AddressOf AddButton_Click
		addButton.Controls.Add(New System.Web.UI.LiteralControl("<img src=""Styles/Standard/Layout/Icons/document_plain_new.gif"" border=""0"" align=""absmiddle"" />&nbsp;Add Page"))
		parent.Controls.Add(addButton)
	End Sub

	Public Event Command(ByVal sender As Object, ByVal args As System.Web.UI.WebControls.CommandEventArgs)

	Protected Sub OnCommand(ByVal sender As Object, ByVal args As System.Web.UI.WebControls.CommandEventArgs)
		RaiseEvent Command(Me, args)
	End Sub

	Protected Sub AddButton_Click(sender As Object, args As EventArgs)
		RaiseEvent Command(Me, New CommandEventArgs("Add", Nothing))
	End Sub

End Class
