' Turns a site integrity check into list items. BuildFromItem evaluates the scripted SiteID and
' FixProblems values of the pane item, looks up the site and runs its integrity check, then
' creates one item per entry of the report's TypeReports. GetAdminFieldList offers the same two
' keys as scripted choices next to the shared data-link fields, so the keys must stay the same in
' both methods. A built item that passes the data-link test is attached to Collection; any other
' goes to DetachItem.
Imports Cybetec.PortalData

Public Class IntegrityReportDataRepository
	Inherits PortalItemRepositoryMemory

	''' <summary>
	''' Descriptors for the two admin fields, shared by all instances and placed in the
	''' DataSourceSource group.
	''' </summary>
	Public Shared DataSourceSourceSiteID As FieldDescriptor = New FieldDescriptor(FieldGroups.DataSourceSource, "Site ID (Domain.Site)", 100)
	Public Shared DataSourceSourceFixErrors As FieldDescriptor = New FieldDescriptor(FieldGroups.DataSourceSource, "Fix Errors", 100)

	Public Overrides Function GetAdminFieldList(item As IPortalItem, context As PortalData.DataContext, Optional getOnly As Boolean = False) As System.Collections.IList
		' Crear la lista de campos a editar
		Dim fields As New ArrayList
		' Se debe cargar el campoDataLink y demás campos de distintas fuentes para ser compartidos por todos los Data Repositories
		PortalData.DataCollection.DataLinkTest.AdminFieldList(fields, item, context)
		PortalData.DataCollection.CreateScriptableChoice(fields, item, "SiteID", DataSourceSourceSiteID, context)
		PortalData.DataCollection.CreateScriptableChoice(fields, item, "FixProblems", DataSourceSourceFixErrors, context)
		Return fields
	End Function

	Public Overrides Function BuildFromItem(paneItem As IPortalItem, _
	context As PortalData.DataContext, Optional options As IPortalItemRepository.BuildOptions = Nothing, _
	Optional errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean
		Dim siteName As String = PortalScript.PortalScriptedValue.EvalToString( _
			paneItem.Value("SiteID"), context, AddressOf OnSelectorChanged _
		)
		' A value that does not convert to a boolean falls back to False, so the check runs
		' without fixing.
		Dim FixProblems As String = PortalHelper.SafeCBool(PortalScript.PortalScriptedValue.Eval( _
			paneItem.Value("FixProblems"), context, AddressOf OnSelectorChanged _
		), False)
		Static settingsList As String() = New String() { _
			"SiteID", "Control", "Inheritance", "Title", "Checked", "Count", "Oddity", _
			"Warnings", "Upgrades", "Errors", "Fixes" _
		}
		Me.m_settingsList.AddRange(settingsList)
		' An empty site name gives a successful build with no items, before any lookup or criteria
		' are set up.
		If siteName = "" Then
			Return True
		End If
		Dim check As PortalIntegrity.SiteIntegrityReport = Nothing
		' An unknown site and an exception from the lookup or the check both return False; the
		' caller sees the message only when an errorHandler was passed.
		Try
			Dim site As PortalSites.SiteInfo = PortalSites.Sites(siteName)
			If site Is Nothing Then
				If errorHandler Is Nothing = False Then
					errorHandler(Me, New PortalItemErrorEventArgs(String.Format("Invalid site name '{0}'.", siteName), paneItem))
				End If
				Return False
			End If
			check = site.CheckIntegrity(FixProblems)
		Catch err As Exception
			If errorHandler Is Nothing = False Then
				errorHandler(Me, New PortalItemErrorEventArgs(err.Message, paneItem))
			End If
			Return False
		End Try
		Criteria = New PortalData.DataCollection.DataLinkTest(context)
		For Each reportEntry As System.Collections.DictionaryEntry In check.TypeReports
			Dim integrity As PortalIntegrity.IntegrityReport = reportEntry.Value
			' Each item is keyed by its TypeReports key. SiteID, Control, Inheritance and Title go
			' to item values, the counters go to item settings, and the report entry is kept as
			' ItemSource.
			Dim item As IPortalItem = CreateItem(reportEntry.Key)
			item.Value("SiteID") = siteName
			item.Value("Control") = integrity.Control
			item.Value("Inheritance") = integrity.Inheritance
			item.Value("Title") = integrity.Title
			item.ItemSettings.SetSetting("Checked", integrity.Checked)
			item.ItemSettings.SetSetting("Count", integrity.Count)
			item.ItemSettings.SetSetting("Oddity", integrity.Oddity)
			item.ItemSettings.SetSetting("Warnings", integrity.Warnings)
			item.ItemSettings.SetSetting("Upgrades", integrity.Upgrades)
			item.ItemSettings.SetSetting("Errors", integrity.Errors)
			item.ItemSettings.SetSetting("Fixes", integrity.Fixes)
			item.ItemSource = integrity
			If Criteria.Test(item) Then
				Collection.AttachChild(item)
			Else
				DetachItem(item)
			End If
		Next
		Return True
	End Function

End Class
