' Renders the current site's pages as an HTML table and turns clicks into a Command event. Render
' sorts the pages by name and writes one row per page. The name and title link to a "Select"
' postback and a gear icon links to an "Admin" postback, each carrying the page's ItemID.
' RaisePostBackEvent splits that argument back into a command name and argument. PaneContext must
' be set before rendering, since Render reads the pages from it.
Imports Cybetec.PortalSites

Public Class PortalPagesDump
	Inherits System.Web.UI.Control
	Implements System.Web.UI.IPostBackEventHandler

	Private m_paneContext As PortalData.DataContext

	Public Property PaneContext As PortalData.DataContext
		Get
			Return m_paneContext
		End Get
		Set(value As PortalData.DataContext)
			m_paneContext = value
		End Set
	End Property

	Protected Overrides Sub Render(writer As System.Web.UI.HtmlTextWriter)
		' HtmlTextWriter attributes apply to the next RenderBeginTag, so each AddAttribute call
		' must come right before the tag it belongs to.
		writer.AddAttribute("class", "admin_pages")
		writer.AddAttribute("id", ClientID)
		writer.RenderBeginTag("table")
		' The pages go into a new list, so sorting does not reorder the site's own collection.
		Dim itemsList As ArrayList = New ArrayList(m_paneContext.Site.SiteInfo.Pages)
		itemsList.Sort(New PortalItemSorterByName())
		For Each item As IPortalItem In itemsList
			writer.RenderBeginTag("tr")
			writer.AddAttribute("class", "admin_name_bold")
			writer.RenderBeginTag("td")
			writer.AddAttribute("href", "javascript:" + Page.ClientScript.GetPostBackEventReference(Me, "Select" + "," + item.ItemID.ToString()))
			writer.RenderBeginTag("a")
			' Name
			writer.WriteEncodedText(item.ItemName)
			' End of link
			writer.RenderEndTag()
			writer.RenderEndTag()
			' Title
			writer.AddAttribute("class", "admin_name")
			writer.RenderBeginTag("td")
			writer.AddAttribute("href", "javascript:" + Page.ClientScript.GetPostBackEventReference(Me, "Select" + "," + item.ItemID.ToString()))
			writer.RenderBeginTag("a")
			writer.WriteEncodedText(item.Title)
			writer.RenderEndTag()
			writer.RenderEndTag()
			' Configure command
			writer.AddAttribute("class", "admin_action")
			writer.RenderBeginTag("td")
			writer.AddAttribute("href", "javascript:" + Page.ClientScript.GetPostBackEventReference(Me, "Admin" + "," + item.ItemID.ToString()))
			writer.RenderBeginTag("a")
			writer.AddAttribute("src", "Styles/Standard/Layout/Icons/document_gear.gif")
			writer.RenderBeginTag("img")
			writer.RenderEndTag()
			writer.RenderEndTag()
			writer.RenderEndTag()
			writer.RenderEndTag()
		Next
		writer.RenderEndTag()
	End Sub

	Public Sub RaisePostBackEvent(eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
		Dim delimPos As Integer = eventArgument.IndexOf(","c)
		' Splits at the first comma only, so "Admin,42" gives command name "Admin" and argument
		' "42". An argument with no comma, or one that starts with a comma, raises nothing.
		If delimPos > 0 Then
			Dim args As New System.Web.UI.WebControls.CommandEventArgs(eventArgument.Substring(0, delimPos), eventArgument.Substring(delimPos + 1))
			Me.OnCommand(args)
		End If	
	End Sub

	Public Event Command(ByVal sender As Object, ByVal args As System.Web.UI.WebControls.CommandEventArgs)

	Protected Sub OnCommand(ByVal args As System.Web.UI.WebControls.CommandEventArgs)
		RaiseEvent Command(Me, args)
	End Sub

End Class
