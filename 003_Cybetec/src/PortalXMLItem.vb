' Holds an in-memory portal item with its XML-backed settings, four role slots and a list of child
' items. A role read falls back to the item this one inherits from when its slot is empty. Child
' lists are filtered by state and sorted on every read. Attach and detach keep the local list in
' step with the base class.
Imports System.Web.HttpContext

Public Class PortalXMLItem
	Inherits PortalItemBase

#Region "Class / Public ---------------------------------------------------------------------														constructors and destructors"

	Public Sub New(ByVal repository As IPortalItemRepository)
		MyBase.New(repository)
	End Sub

#End Region

#Region "Class / Public ---------------------------------------------------------------------														vars + consts/enums"

	Public PortalItems As Object

	Public _ItemSettings As New PortalXMLItemSettings(Me)
	Public ItemName_Original As String

	Public _ItemRoles(3) As String
	Public _ItemChildren As New ArrayList
	Public m_dbID As Integer = -1
	Public m_dbParentID As Integer = -1

#End Region

#Region "Class / Public ---------------------------------------------------------------------														(trans)properties"

	Public Overrides ReadOnly Property ItemSettings() As IPortalItemSettings
		Get
			Return _ItemSettings
		End Get
	End Property

	Default Public Overrides Property ItemRoles(ByVal which As Integer) As String
		Get
			' Nothing and "" compare equal in VB, so an unset slot also falls back; which must be
			' 0 to 3.
			If _ItemRoles(which) <> "" Then
				Return _ItemRoles(which)
			Else
				If Not Me.InheritsFrom Is Nothing Then
					Return m_inheritsFrom(which)
				Else
					Return Nothing
				End If
			End If

		End Get
		Set(ByVal Value As String)
			_ItemRoles(which) = Value
		End Set
	End Property

	Public Overrides ReadOnly Property Children(Optional ByVal itemstates As PortalItemState = PortalItemState.Active) As System.Collections.IList
		Get
			Dim _list As ArrayList
			If itemstates <> PortalItemState.All Then
				_list = FilterByState(_ItemChildren, itemstates)
			Else
				' For All, a shallow clone is sorted, which leaves the stored order of
				' _ItemChildren unchanged; ArrayList.Sort needs the children to be comparable.
				_list = DirectCast(_ItemChildren.Clone, ArrayList)
			End If
			_list.Sort()
			Return _list
		End Get
	End Property

	Public Overrides ReadOnly Property HasChildren() As Boolean
		Get
			' Counts children in every state, so it can be True while Children() with its Active
			' default returns an empty list.
			Return (_ItemChildren.Count > 0)
		End Get
	End Property

#End Region

#Region "Class / Public ---------------------------------------------------------------------														methods"

	Public Overrides Sub AttachChild(ByVal Item As IPortalItem)
		_ItemChildren.Add(Item)
		MyBase.AttachChild(Item)
	End Sub

	Public Overrides Sub DetachChild(ByVal Item As IPortalItem)
		_ItemChildren.Remove(Item)
		MyBase.DetachChild(Item)
	End Sub

#End Region

End Class
