' Declares the contract for a named, enumerable store of portal items. Items are created,
' prepared, attached or detached, and looked up by name, ID or position. They are saved one at a
' time or between BeginMultipleSave and EndMultipleSave. A repository can be built from a source
' item under BuildOptions, can turn an ID into a string reference and back, and can reach related
' repositories through the name-keyed RepositoryCollection. Implementers expose events for added
' and deleted items, reported errors and data source changes.
Imports Cybetec.PortalData
Imports System.Globalization
Public Interface IPortalItemRepository
	Inherits ICollection

	Property Name() As String

	ReadOnly Property Attributes() As List(Of PortalItemRepositoryAttribute)

	Function CreateItem(ByVal Name As String) As IPortalItem
	Sub Add(ByVal item As IPortalItem)
	Sub AttachItem(ByVal item As IPortalItem)
	Sub DetachItem(ByVal item As IPortalItem)
	Sub PrepNewItem(ByVal item As IPortalItem)
	Function GetItem(ByVal Name As String) As IPortalItem
	Sub Filter(ByVal filter As DataCollection.DataLinkTest)
	''' <summary>
	''' SaveItem has three outcomes, so callers cannot treat its result as a plain success flag. A
	''' Defered save is neither a success nor a failure.
	''' </summary>
	Enum SaveResults
		Success
		Failure
		Defered
	End Enum
	Function SaveItem(ByVal item As IPortalItem) As SaveResults
	Sub BeginMultipleSave()
	Sub EndMultipleSave()

	Property DefaultCulture() As CultureInfo

	''' <summary>
	''' The item of that name, as GetItem; setting it attaches the item under that name.
	''' </summary>
	Default Property ItemByName(ByVal Name As String) As IPortalItem
	ReadOnly Property ItemByID(ByVal ID As Integer) As IPortalItem
	ReadOnly Property Item(ByVal Index As Integer) As IPortalItem

	ReadOnly Property GetCommonSettings() As IList

	Function AllocateTempID() As Integer

	Class BuildOptions
		''' <summary>
		''' The AllItems initializer runs first and is then overwritten by the only constructor, so
		''' Flags always ends up as the value passed in.
		''' </summary>
		Public Flags As RepositoryBuildFlags = RepositoryBuildFlags.AllItems
		''' <summary>
		''' Left at 0 unless the caller sets it after construction.
		''' </summary>
		Public MaxItemCount As Integer

		Public Sub New(ByVal flags As RepositoryBuildFlags)
			Me.Flags = flags
		End Sub

		''' <summary>
		''' Key built from both option fields, e.g. flags AllItems with MaxItemCount 10 gives
		''' "O_AllItemsC10". Two options with equal flags and count share a key.
		''' </summary>
		Public ReadOnly Property UniqueID() As String
			Get
				Return "O_" & Flags.ToString & "C" & MaxItemCount.ToString
			End Get
		End Property
	End Class

	Function BuildFromItem(ByVal item As IPortalItem, ByVal context As DataContext, Optional ByVal options As IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As ReportErrorEventHandler = Nothing) As Boolean

	Function GetAdminFieldList(ByVal item As IPortalItem, ByVal context As DataContext, Optional ByVal getOnly As Boolean = False) As IList

	ReadOnly Property Collection() As IPortalItem

	Property Source() As IPortalItem

	Function BuildRef(ByVal ID As Integer, ByVal context As DataContext) As String

	Function ResolveRef(ByVal Ref As String, ByVal context As DataContext) As IPortalItem

	Property SiteInfo() As PortalSites.SiteInfo

	Class RepositoryCollection
		Inherits DictionaryBase

		''' <summary>
		''' The underlying hashtable throws on a duplicate name, and keys are compared
		''' case-sensitively.
		''' </summary>
		Public Sub Add(ByVal name As String, ByVal rep As IPortalItemRepository)
			Dictionary.Add(name, rep)
		End Sub

		''' <summary>
		''' Copies every entry of another collection into this one. If a name already exists, the
		''' call throws partway and the names copied before it stay added.
		''' </summary>
		Public Sub Add(ByVal copy As IPortalItemRepository.RepositoryCollection)
			Dim name As String

			For Each name In copy.Dictionary.Keys
				Dictionary.Add(name, copy.Item(name))
			Next
		End Sub

		''' <summary>
		''' Returns Nothing for a name that is not present instead of throwing.
		''' </summary>
		Default ReadOnly Property Item(ByVal name As String) As IPortalItemRepository
			Get
				Return CType(Dictionary.Item(name), IPortalItemRepository)
			End Get
		End Property

		ReadOnly Property Values() As ICollection
			Get
				Return Dictionary.Values
			End Get
		End Property
	End Class

	ReadOnly Property RelatedRepositories() As IPortalItemRepository.RepositoryCollection

	Event ItemAdded(ByVal sender As Object, ByVal piArgs As PortalItemEventArgs)
	Event ItemDeleted(ByVal sender As Object, ByVal piArgs As PortalItemEventArgs)
	Event ReportError(ByVal sender As Object, ByVal pierArgs As PortalItemErrorEventArgs)
	Event DataSourceChanged(ByVal sender As Object, ByVal e As EventArgs)
	Sub OnSelectorChanged(ByVal sender As Object, ByVal args As IPortalSelectable.SelectorChangedEventArgs)

End Interface
