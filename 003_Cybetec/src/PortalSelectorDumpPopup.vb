Imports System.Web.UI

''' <summary>
''' The admin popup of the session's selectors and their values: the pages popup with a table of
''' the selectors in place of the pages list, and without its Add Page action.
''' </summary>
Public Class PortalSelectorDumpPopup
	Inherits PortalPagesDumpPopup

	Public Sub New()
		Me.Title = "Selectors"
		Me.IconSrc = "Styles/Standard/Layout/Icons/Big/selectors.gif"
	End Sub

	''' <summary>
	''' Always the selector table; the pages popup's own template is not used.
	''' </summary>
	Public Overrides Property Template() As ITemplate
		Get
			Return New CompiledTemplateBuilder(AddressOf CreateSelectorsTemplate)
		End Get
		Set(value As ITemplate)
		End Set
	End Property

	''' <summary>
	''' Always none, so the popup has no actions row.
	''' </summary>
	Public Overrides Property ActionsTemplate() As ITemplate
		Get
			Return Nothing
		End Get
		Set(value As ITemplate)
		End Set
	End Property

	Public Sub CreateSelectorsTemplate(parent As Control)
		Dim table As New SelectorTable
		table.Popup = Me
		parent.Controls.Add(table)
	End Sub

	''' <summary>
	''' Written when rendered, so it shows the values the request ends with.
	''' </summary>
	Private Class SelectorTable
		Inherits Control

		Public Popup As PortalSelectorDumpPopup

		Protected Overrides Sub Render(writer As HtmlTextWriter)
			Dim selectors As PortalSelectorList = Popup.PaneContext.SessionContext.Selectors
			Dim names As New ArrayList(selectors.Items(True))
			names.Sort()
			writer.AddAttribute("class", "admin_pages")
			writer.RenderBeginTag("table")
			For Each name As String In names
				writer.RenderBeginTag("tr")
				writer.AddAttribute("class", "admin_name_bold")
				writer.RenderBeginTag("td")
				writer.WriteEncodedText(name)
				writer.RenderEndTag()
				writer.AddAttribute("class", "admin_name")
				writer.RenderBeginTag("td")
				writer.WriteEncodedText(PortalHelper.DumpToString(selectors(name).Value(Nothing)))
				writer.RenderEndTag()
				writer.RenderEndTag()
			Next
			writer.RenderEndTag()
		End Sub
	End Class

End Class
