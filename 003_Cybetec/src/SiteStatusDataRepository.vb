''' <summary>
''' Lists every value of the site status enum as an item keyed and titled by its name, with StatusID
''' holding the value. Every item is attached without filtering, and the build always succeeds.
''' </summary>
Public Class SiteStatusDataRepository
	Inherits PortalItemRepositoryMemory

	Public Overrides Function BuildFromItem(paneItem As IPortalItem, _
		context As PortalData.DataContext, Optional options As IPortalItemRepository.BuildOptions = Nothing, Optional errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean
		m_settingsList.AddRange(New String() {"StatusID", "StatusTitle"})
		For Each val As Object In System.Enum.GetValues(GetType(PortalSites.SiteInfo.SiteStatus))
			Dim statusText As String = System.Enum.GetName(GetType(PortalSites.SiteInfo.SiteStatus), val)
			Dim item As IPortalItem = CreateItem(statusText)
			item.Value("StatusID") = val
			item.Value("StatusTitle") = statusText
			Collection.AttachChild(item)
		Next
		Return True
	End Function

End Class
