' Keeps portal items in memory and persists them as an XML file whose path is resolved through the
' current HTTP request's Server.MapPath. Loading rebuilds top-level items under Collection and
' remembers the file, after which SaveItems rewrites that same file. SaveItem gives unsaved items
' a fresh ID and stamps a change time before the base save. CreateItem stamps the creation time
' and the current web user as owner. Every file operation and item creation needs
' HttpContext.Current.
Imports System.Web
Imports System.IO
Imports System.Xml
Imports System.Globalization

Public Class PortalItemRepositoryMemory
	Inherits PortalItemRepositoryBase

	Protected m_storageFilename As String = Nothing

	Public Sub New()
	End Sub

	''' <summary>
	''' The given names are appended to the repository's common settings list.
	''' </summary>
	Public Sub New(ByVal commonSettings() As String)
		m_settingsList.AddRange(commonSettings)
	End Sub

	''' <summary>
	''' The common settings given one by one, e.g. New PortalItemRepositoryMemory("UserName", "Password").
	''' </summary>
	Public Sub New(ByVal commonSetting As String, ByVal ParamArray moreCommonSettings() As String)
		m_settingsList.Add(commonSetting)
		m_settingsList.AddRange(moreCommonSettings)
	End Sub

	Public Sub New(ByVal SiteInfo As PortalSites.SiteInfo)
		MyBase.New(SiteInfo)
	End Sub

	''' <summary>
	''' The storage filename is copied too, so a clone saves to the same file.
	''' </summary>
	Public Sub New(ByVal clone As PortalItemRepositoryMemory)
		MyBase.New(clone)
		m_storageFilename = clone.m_storageFilename
	End Sub

	Public Overrides Function Clone() As Object
		Return New PortalItemRepositoryMemory(Me)
	End Function

	''' <summary>
	''' VB treats Nothing as "", so a repository that was never loaded or saved skips writing
	''' entirely. Inherited settings are never written from here.
	''' </summary>
	Public Overrides Sub SaveItems()
		If StorageFilename <> "" Then
			SaveItemsToFile(StorageFilename, False)
		End If
	End Sub

	Public Property StorageFilename() As String

		Get
			Return m_storageFilename
		End Get

		Set(ByVal Value As String)
			m_storageFilename = Value
		End Set

	End Property

	''' <summary>
	''' Each element is imported with Inheritance.NoConnect. The requested inheritance is connected
	''' only after the item is attached under Collection. Non-element nodes such as comments are
	''' skipped. The repository's Name is replaced by the root's name attribute. StorageFilename is
	''' set only after the whole load succeeds.
	''' </summary>
	Public Sub LoadItemsFromFile(ByVal filename As String, ByVal connect As Inheritance)
		Dim strFilename As String
		Dim node As XmlNode
		Dim doc As New XmlDocument
		' Load up the DOM
		strFilename = Path.Combine(HttpContext.Current.Server.MapPath(Nothing), filename)
		doc.Load(strFilename)
		Name = doc.DocumentElement.GetAttribute("name")
		' Process the child nodes 
		For Each node In doc.DocumentElement.ChildNodes
			If node.NodeType = XmlNodeType.Element Then
				Dim item As IPortalItem

				item = PortalItemHelper.ImportFromXML(Me, Nothing, CType(node, XmlElement), True, Inheritance.NoConnect)
				Collection.AttachChild(item)
				PortalItemHelper.ConnectInheritance(item, connect)
			End If
		Next
		StorageFilename = filename
	End Sub

	''' <summary>
	''' Writes a "portalitems" root carrying the repository name, mirroring what LoadItemsFromFile
	''' reads. Only items with no parent, or with Collection as parent, are exported at the top
	''' level. Enumeration runs under SyncRoot so the set of items cannot change mid-export.
	''' </summary>
	Public Sub SaveItemsToFile(ByVal filename As String, ByVal inheritedSettings As Boolean)
		Dim strFilename As String
		Dim root As XmlElement
		Dim doc As New XmlDocument
		strFilename = Path.Combine(HttpContext.Current.Server.MapPath(Nothing), filename)
		doc.AppendChild(doc.CreateXmlDeclaration("1.0", Nothing, Nothing))
		root = doc.CreateElement("portalitems")
		root.SetAttribute("name", Name)
		doc.AppendChild(root)
		' Process the child nodes [items within this collection that do not have a parent]
		SyncLock Me.SyncRoot
			Dim item As IPortalItem
			For Each item In Me
				If item.ItemParent Is Nothing OrElse item.ItemParent Is Collection Then
					PortalItemHelper.ExportToXML(item, root, True, inheritedSettings)
				End If
			Next
		End SyncLock
		doc.Save(strFilename)
		StorageFilename = filename
	End Sub

	Public Overrides Function SaveItem(ByVal item As IPortalItem) As IPortalItemRepository.SaveResults
		' If we need to provide a new ID then take it from the list
		If item.ItemID <= -4 Then
			item.ItemID = m_nextID
			m_nextID += 1
		End If
		' Stamp change onto item
		item.ItemSettings.SetSetting("Changed", Now, CultureInfo.InvariantCulture)
		Return MyBase.SaveItem(item)
	End Function

	Public Overrides Function CreateItem(ByVal Name As String) As IPortalItem
		Dim item As IPortalItem

		item = MyBase.CreateItem(Name)
		' Owner is the current request's user name, which can be empty for an anonymous user.
		item.ItemSettings.SetSetting("Created", Now, CultureInfo.InvariantCulture)
		item.ItemSettings.SetSetting("Owner", HttpContext.Current.User.Identity.Name, CultureInfo.InvariantCulture)
		Return item
	End Function

End Class
