''' <summary>
''' Exposes the items of another site's repository. BuildFromItem resolves a domain from the
''' scripted DomainName value, then a site in it from the scripted SiteName value, then asks that
''' site for a repository, passing the CreateSiteIfNeeded setting. On success the repository becomes
''' ReferedRep, is filtered with a data-link test built from the context, and the build returns
''' True. A missing domain, site or repository each returns False and, when an errorHandler was
''' given, reports its own message. GetAdminFieldList offers the shared data-link fields, the two
''' scripted choices and the CreateSiteIfNeeded check box, matching the keys read here.
''' </summary>
Public Class PortalSiteItemsDataRepository
	Inherits PortalReferedRepository

	Public Overrides Function GetAdminFieldList(item As IPortalItem, context As PortalData.DataContext, Optional getOnly As Boolean = False) As System.Collections.IList
		Dim list As New ArrayList
		PortalData.DataCollection.DataLinkTest.AdminFieldList(list, item, context)
		PortalData.DataCollection.CreateScriptableChoice(list, item, "DomainName", PortalSites.DataSourceSourceDomainName, context)
		PortalData.DataCollection.CreateScriptableChoice(list, item, "SiteName", PortalSites.DataSourceSourceSiteName, context)
		list.Add(New PortalFieldBoolean(item, "CreateSiteIfNeeded", PortalSites.DataSourceOptionsCreateIfNeeded))
		Return list
	End Function

	Public Overrides Function BuildFromItem(
			paneItem As IPortalItem, 
			context As PortalData.DataContext, 
			Optional options As IPortalItemRepository.BuildOptions = Nothing,
			Optional errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing
		) As Boolean
		Dim domain As PortalSites.DomainInfo = PortalSites.Sites.Domains( _
			PortalScript.PortalScriptedValue.EvalToString( _
				paneItem.Value("DomainName"), context, AddressOf OnSelectorChanged _
			) _
		)
		If domain Is Nothing = False Then
			Dim site As PortalSites.SiteInfo = domain.Sites( _
				PortalScript.PortalScriptedValue.EvalToString( _
					paneItem.Value("SiteName"), context, AddressOf OnSelectorChanged _
				) _
			)
			If (site Is Nothing) = False Then
				' The CreateSiteIfNeeded flag is read from the settings of paneItem, whose admin
				' field list defines it.
				Dim repository As IPortalItemRepository = _
					site( _
						Nothing, _
						paneItem.ItemSettings.GetBooleanSetting("CreateSiteIfNeeded") _
					)
				If (repository Is Nothing) = False Then
					ReferedRep = repository
					Filter(New PortalData.DataCollection.DataLinkTest(context))
					Return True
				Else
					If errorHandler Is Nothing = False Then
						errorHandler.Invoke(Me, New PortalItemErrorEventArgs("The Data Repository could not be created.", paneItem))
					End If
				End If
			Else
				If errorHandler Is Nothing = False Then
					errorHandler.Invoke(Me, New PortalItemErrorEventArgs("The site does not exist.", paneItem))
				End If
			End If
		Else
			If errorHandler Is Nothing = False Then
				errorHandler.Invoke(Me, New PortalItemErrorEventArgs("The domain does not exist.", paneItem))
			End If
		End If
		Return False
	End Function

End Class
