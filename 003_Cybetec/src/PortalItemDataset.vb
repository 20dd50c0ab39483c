' Represents a portal item whose settings are the columns of a single DataRow. Settings that
' cannot yet go into the row, because no row is set or the column is missing, are parked in a
' PortalItemSettingsSimple. They stay there until MoveSettingsToRow pushes them in after a row is
' assigned. The item's name, pane class, roles and order map to fixed PI_ columns. The item never
' has children and counts as new while no row is attached.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization

Public Class PortalItemDataset
	Inherits PortalItemBase

	''' <summary>
	''' Reads and writes go to the row first, matching column names case-insensitively, and fall
	''' back to the held settings.
	''' </summary>
	Public Class PortalItemSettingsDataset
		Inherits PortalItemSettings

		Public m_item As IPortalItem
		Public Row As DataRow

		''' <summary>
		''' When True, SetSettingInRow adds a missing column to the row's table. That column is
		''' created without a type, so DataColumn gives it its default String type.
		''' </summary>
		Public CreateColsIfMissing As Boolean = False

		''' <summary>
		''' Created lazily by the first SetSetting that misses the row, and reset to Nothing once
		''' MoveSettingsToRow has emptied it.
		''' </summary>
		Protected m_settingsOnHold As PortalItemSettingsSimple

		Public Sub New(ByVal item As IPortalItem)
			m_item = item
		End Sub

		''' <summary>
		''' Without createIfRequired this returns Nothing when nothing is held, so callers must
		''' check before use.
		''' </summary>
		Public ReadOnly Property SettingsOnHold(Optional ByVal createIfRequired As Boolean = False) As PortalItemSettingsSimple
			Get
				If m_settingsOnHold Is Nothing Then
					If createIfRequired Then
						m_settingsOnHold = New PortalItemSettingsSimple(m_item)
					End If
				End If
				Return m_settingsOnHold
			End Get
		End Property

		''' <summary>
		''' Call after Row is assigned. Each held setting that the row accepts is written and
		''' removed from the holder, and any setting without a matching column stays held.
		''' </summary>
		Public Sub MoveSettingsToRow()
			If Not m_settingsOnHold Is Nothing Then
				With m_settingsOnHold
					Dim Name As String
					Dim Value As Object
					Dim names() As Object

					' Make a copy of the names so we can remove them as we go
					ReDim names(.Items(True).Count - 1)
					.Items(True).CopyTo(names, 0)
					For Each Name In names
						' Lookup the setting in the settings object
						Value = Nothing
						If .FindSetting(Name, Value) Then
							' Look up the setting in ourselves
							If SetSettingInRow(Name, Value) Then
								' For every setting we find we move it into ourselves
								' and remove it from the settings object
								.RemoveSetting(Name)
							End If
						End If
					Next
					' If all settings are processed
					' then remove the settings object signifying that
					' nothing is left waiting to be stored in the row
					If .Settings.Count = 0 Then
						m_settingsOnHold = Nothing
					End If
				End With
			End If
		End Sub

		''' <summary>
		''' Does nothing, so the row and the held settings survive a Clear.
		''' </summary>
		Public Overrides Sub Clear()
		End Sub

		''' <summary>
		''' Inherited and culture are not used here. A column match returns True even when its value
		''' is DBNull, which is reported as Nothing. A deleted row is read from its Original version
		''' because its current values cannot be read.
		''' </summary>
		Public Overrides Function FindSetting(ByVal Name As String, ByRef Value As Object, Optional ByVal Inherited As Boolean = True, Optional ByVal culture As CultureInfo = Nothing) As Boolean
			Dim col As DataColumn, idx As Integer

			If Not Row Is Nothing Then
				For idx = 0 To Row.Table.Columns.Count - 1
					col = Row.Table.Columns(idx)
					If String.Compare(col.ColumnName, Name, True) = 0 Then
						If Row.RowState = DataRowState.Deleted Then
							Value = Row.Item(idx, DataRowVersion.Original)
						Else
							Value = Row.Item(idx)
						End If
						If TypeOf Value Is DBNull Then
							Value = Nothing
						End If
						Return True
					End If
				Next
			End If

			If Not Me.SettingsOnHold Is Nothing Then
				' Only reached when no column matched; held settings are always looked up with the
				' invariant culture.
				If Me.SettingsOnHold.FindSetting(Name, Value, True, CultureInfo.InvariantCulture) Then
					Return True
				End If
			End If

			Return False

		End Function

		''' <summary>
		''' Returns False when there is no row, or no matching column and CreateColsIfMissing is
		''' off. The value is converted to the column's DB type and nullability before it is stored.
		''' EndEdit runs in Finally, so the edit is closed even when the conversion throws, and the
		''' exception still propagates.
		''' </summary>
		Public Function SetSettingInRow(ByVal Name As String, ByVal Value As Object, Optional ByVal culture As CultureInfo = Nothing) As Boolean
			Dim col As DataColumn = Nothing, idx As Integer, col2 As DataColumn

			If Not Row Is Nothing Then
				For idx = 0 To Row.Table.Columns.Count - 1
					col2 = Row.Table.Columns(idx)
					If String.Compare(col2.ColumnName, Name, True) = 0 Then
						col = col2
						Exit For
					End If
				Next

				If col Is Nothing AndAlso CreateColsIfMissing Then
					col = New DataColumn(Name)
					Row.Table.Columns.Add(col)
					' The column list is scanned again so idx points at the newly added column,
					' because the write below indexes by idx.
					For idx = 0 To Row.Table.Columns.Count - 1
						col2 = Row.Table.Columns(idx)
						If String.Compare(col2.ColumnName, Name, True) = 0 Then
							col = col2
							Exit For
						End If
					Next
				End If
			End If

			If Not col Is Nothing Then
				Row.BeginEdit()
				Try
					Row.Item(idx) = PortalScript.PortalScriptedValue.EvalToDBType(Value, PortalScript.PortalScriptedValue.TypeToDBType(col.DataType), col.AllowDBNull)
				Finally
					Row.EndEdit()
				End Try
				Return True
			End If

			Return False

		End Function

		Public Overrides Function SetSetting(ByVal Name As String, ByVal Value As Object, Optional ByVal culture As CultureInfo = Nothing) As Boolean
			If SetSettingInRow(Name, Value, culture) Then
				Return True
			End If
			' On fallback, the caller's culture is dropped in favour of the invariant culture, and
			' the holder is created if needed.
			Return Me.SettingsOnHold(True).SetSetting(Name, Value, CultureInfo.InvariantCulture)
		End Function

		''' <summary>
		''' Does nothing. MoveSettingsToRow removes names through the holder's own RemoveSetting,
		''' not through this one.
		''' </summary>
		Public Overrides Sub RemoveSetting(ByVal Name As String, Optional ByVal culture As CultureInfo = Nothing)
		End Sub

		''' <summary>
		''' While anything is held, only the held names are returned, not the row's columns.
		''' </summary>
		Public Overrides ReadOnly Property Items(Optional ByVal Inherited As Boolean = True) As System.Collections.ICollection
			Get
				Dim col As DataColumn, names As New ArrayList
				If Not Me.SettingsOnHold Is Nothing Then
					Return Me.SettingsOnHold.Items
				End If
				For Each col In Row.Table.Columns
					names.Add(col.ColumnName)
				Next
				Return names
			End Get
		End Property

	End Class

	Public m_itemSettings As New PortalItemSettingsDataset(Me)

	Public Sub New(ByVal repository As IPortalItemRepository)
		MyBase.New(repository)
		' An ID of -4 marks the item as unsaved. PortalItemRepositoryMemory.SaveItem replaces any
		' ID of -4 or below with a fresh one.
		m_itemID = -4
	End Sub

	Public Overrides ReadOnly Property ItemSettings() As IPortalItemSettings
		Get
			Return m_itemSettings
		End Get
	End Property

	Public Overrides Property ItemName() As String
		Get
			' An unnamed, unsaved item reads as "Item:-4".
			Return m_itemSettings.GetStringSetting("PI_Name", "Item:" & ItemID)
		End Get
		Set(ByVal Value As String)
			m_itemSettings.SetSetting("PI_Name", Value)
		End Set
	End Property

	Public Overrides Property ItemPaneClass() As String
		Get
			' The setter ignores its value, so the pane class comes only from the PI_ASPFilename
			' column.
			Return m_itemSettings.GetStringSetting("PI_ASPFilename")
		End Get
		Set(ByVal Value As String)
		End Set
	End Property

	Public Overrides Property ItemRoles(ByVal which As Integer) As String
		Get
			Select Case which
				Case IPortalItem.Roles.ROLE_ACCESS
					Return m_itemSettings.GetStringSetting("PI_View")
				Case IPortalItem.Roles.ROLE_ADMIN
					Return m_itemSettings.GetStringSetting("PI_Admin")
				Case IPortalItem.Roles.ROLE_EDIT
					Return m_itemSettings.GetStringSetting("PI_Edit")
				Case Else
					' Any other role number reads as an empty string, and setting it does nothing.
					Return ""
			End Select
		End Get
		Set(ByVal Value As String)
			Select Case which
				Case IPortalItem.Roles.ROLE_ACCESS
					m_itemSettings.SetSetting("PI_View", Value)
				Case IPortalItem.Roles.ROLE_ADMIN
					m_itemSettings.SetSetting("PI_Admin", Value)
				Case IPortalItem.Roles.ROLE_EDIT
					m_itemSettings.SetSetting("PI_Edit", Value)
			End Select
		End Set
	End Property

	Public Overrides Property ItemOrder() As Integer
		Get
			' Falls back to the base index when PI_Order is absent.
			Return m_itemSettings.GetIntSetting("PI_Order", MyBase.m_itemIndex)
		End Get
		Set(ByVal Value As Integer)
			m_itemSettings.SetSetting("PI_Order", Value)
		End Set
	End Property

	Public Overrides ReadOnly Property Children(Optional ByVal itemstates As PortalItemState = PortalItemState.Active) As System.Collections.IList
		Get
			Return New IPortalItem() {}
		End Get
	End Property

	Public Overrides ReadOnly Property HasChildren() As Boolean
		Get
			Return False
		End Get
	End Property

	''' <summary>
	''' Setting True detaches the row so the item reads as new again. Setting False changes nothing.
	''' </summary>
	Public Overrides Property IsNew() As Boolean
		Get
			Return m_itemSettings.Row Is Nothing
		End Get
		Set(ByVal Value As Boolean)
			If Value Then
				m_itemSettings.Row = Nothing
			End If
		End Set
	End Property

End Class
