''' <summary>
''' Lists the file areas of every site in the domain named by the scripted SitesDomainName value,
''' one item per area. Each item is keyed by its site's name, so a site with two areas gives two
''' items under one key. Items carry the qualified SiteID and the area's Path, Internal, Title and
''' Name, keep the area as ItemSource, and are attached only if they pass the data-link test. An
''' unknown domain gives an empty, successful build. SaveItem writes Title and Path back to the
''' area, saves the domain of the site found by SiteID, and reports Success even when no site is
''' found.
''' </summary>
Public Class SiteAreasDataRepository
	Inherits PortalItemRepositoryMemory

	Public Overrides Function GetAdminFieldList(item As IPortalItem, context As PortalData.DataContext, Optional getOnly As Boolean = False) As System.Collections.IList
		' Crear la lista de campos a editar
		Dim fields As New ArrayList
		' Se debe cargar el campoDataLink y demás campos de distintas fuentes para ser compartidos por todos los Data Repositories
		PortalData.DataCollection.DataLinkTest.AdminFieldList(fields, item, context)
		PortalData.DataCollection.CreateScriptableChoice(fields, item, "SitesDomainName", PortalSites.DataSourceSourceDomainName, context)
		Return fields
	End Function

	Public Overrides Function BuildFromItem(paneItem As IPortalItem, context As PortalData.DataContext, Optional options As IPortalItemRepository.BuildOptions = Nothing, Optional errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean
		Dim domain As PortalSites.DomainInfo = PortalSites.Sites.Domains( _
			PortalScript.PortalScriptedValue.EvalToString( _
				paneItem.Value("SitesDomainName"), context, AddressOf OnSelectorChanged _
			) _
		)
		Criteria = New PortalData.DataCollection.DataLinkTest(context)
		Static settingsList As String() = New String() { _
			"SiteID", "Name", "Title", "Internal", "Path" _
		}
		Me.m_settingsList.AddRange(settingsList)
		If domain Is Nothing = False Then
			For Each site As PortalSites.SiteInfo In domain.Sites
				For Each fileArea As PortalFile.Area In site.FileAreas
					Dim siteItem As IPortalItem = CreateItem(site.Name)
					siteItem.Value("SiteID") = site.QualifiedName(site.Domain)
					siteItem.Value("Path") = fileArea.Path
					siteItem.Value("Internal") = fileArea.Internal
					siteItem.Value("Title") = fileArea.Title
					siteItem.Value("Name") = fileArea.Name
					siteItem.ItemSource = fileArea
					If Criteria.Test(siteItem) Then
						Collection.AttachChild(siteItem)
					Else
						DetachItem(siteItem)
					End If
				Next
			Next
		End If
		Return True
	End Function

	Public Overrides Function SaveItem(item As IPortalItem) As IPortalItemRepository.SaveResults
		Dim area As PortalFile.Area = item.ItemSource
		area.Title = item.Value("Title")
		area.Path = item.Value("Path")
		' Acción realizada para forzar el guardado del fichero Web.Config
		Dim site As PortalSites.SiteInfo = PortalSites.Sites(item.Value("SiteID"))
		If site Is Nothing = False Then
			site.Domain.SaveDomain()
		End If
		Return IPortalItemRepository.SaveResults.Success
	End Function

End Class
