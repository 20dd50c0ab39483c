' Lists the sites of one domain as editable items and writes edits back. BuildFromItem reads the
' domain name straight from the pane item's SitesDomainName value without evaluating it as script.
' It builds one item per site and attaches those that pass the data-link test. SaveItem copies
' status, description, category and the default flag from the item to the SiteInfo kept in
' ItemSource, then saves its domain.
Imports Cybetec.PortalData

Public Class SitesDataRepository
	Inherits PortalItemRepositoryMemory

	Public Overrides Function GetAdminFieldList(item As IPortalItem, context As PortalData.DataContext, Optional getOnly As Boolean = False) As System.Collections.IList
		' Crear la lista de campos a editar
		Dim fields As New ArrayList
		' Se debe cargar el campoDataLink y demás campos de distintas fuentes para ser compartidos por todos los Data Repositories
		DataCollection.DataLinkTest.AdminFieldList(fields, item, context)
		DataCollection.CreateScriptableChoice(fields, item, "SitesDomainName", PortalSites.DataSourceSourceDomainName, context)
		Return fields
	End Function

	Public Overrides Function BuildFromItem(paneItem As IPortalItem, _
		context As PortalData.DataContext, Optional options As IPortalItemRepository.BuildOptions = Nothing, _
		Optional errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean
		Dim domain As PortalSites.DomainInfo = PortalSites.Sites.Domains( _
			paneItem.Value("SitesDomainName") _
		)
		Criteria = New PortalData.DataCollection.DataLinkTest(context)
		Me.Collection(1) = "admin;superadmin"
		Static settingsList As String() = New String() { _
			"Name", "Title", "Description", "Category", "IsInternal", _
			"SiteID", "Domain", "Status", "StatusText", "IsDefault" _
		}
		Me.m_settingsList.AddRange(settingsList)
		If domain Is Nothing = False Then
			For Each site As PortalSites.SiteInfo In domain.Sites
				' A site named "Domain" never becomes an item.
				If site.Name <> "Domain" Then
					Dim siteItem As IPortalItem = CreateItem(site.Name)
					siteItem.Value("Name") = site.Name
					siteItem.Value("Title") = site.Title
					siteItem.Value("Description") = site.Description
					siteItem.Value("Domain") = site.Domain.Name
					siteItem.Value("SiteID") = site.QualifiedName(site.Domain)
					siteItem.Value("Status") = site.Status
					siteItem.Value("StatusText") = site.StatusText
					' True only for the site whose name equals the domain's DefaultSiteName.
					siteItem.Value("IsDefault") = (site.Domain.DefaultSiteName = site.Name)
					siteItem.Value("Category") = site.Category
					siteItem.Value("IsInternal") = site.Internal
					siteItem.ItemSource = site
					If Criteria.Test(siteItem) Then
						Collection.AttachChild(siteItem)
					Else
						DetachItem(siteItem)
					End If
				End If
			Next
		End If
		Return True
	End Function

	Public Overrides Function SaveItem(item As IPortalItem) As IPortalItemRepository.SaveResults
		Dim site As PortalSites.SiteInfo = item.ItemSource
		' An item without a SiteInfo source saves nothing, yet the method still reports Success.
		If (site Is Nothing) = False Then
			' Missing settings fall back to status 0, and to Nothing for description and category.
			site.Status = CInt(item.ItemSettings.GetIntSetting("Status", 0))
			' item.Value("StatusText") Read-Only
			site.Description = item.ItemSettings.GetStringSetting("Description", Nothing)
			site.Category = item.ItemSettings.GetStringSetting("Category", Nothing)
			' Only a true flag changes the default; clearing it leaves the domain's default site
			' as it was.
			If item.Value("IsDefault") Then
				site.Domain.DefaultSiteName = site.Name
			End If
			site.Domain.SaveDomain()
		End If
		Return IPortalItemRepository.SaveResults.Success
	End Function

End Class
