' Keeps the portal items of one site in memory and mirrors them into the PortalItem table of a SQL
' Server database. Each item is held twice: in _ItemList, which drives enumeration, Count, Filter
' and lookups by ItemID, and in ItemsHashTable, keyed by the lowercased name the item was last
' registered under, which drives name lookups and GenerateUniqueName. ReadItems loads a site's
' rows, links children to parents by database ID and then connects inheritance from the root
' items. AttachItem, SaveItem and DetachItem then keep both collections, the name keys and the
' rows in step. An m_dbID of -1 marks an item without a row, and ItemID is a separate runtime
' number, taken from NextID or set to a negative value.
Imports System.Data.SqlClient
Imports System.Text

Public Class PortalItems
    Implements IPortalItemRepository
    Public IPortalItemXml
    ''' <summary>
    ''' Keys are ItemName_Original in lower case, so two names differing only by case cannot both be
    ''' registered; values are the same PortalXMLItem instances held in _ItemList.
    ''' </summary>
    Public ItemsHashTable As New Hashtable
    ''' <summary>
    ''' Holds items in load or attach order; Filter removes entries here without touching
    ''' ItemsHashTable.
    ''' </summary>
    Public _ItemList As IList = New ArrayList

    Public Event ItemAdded As IPortalItemRepository.ItemAddedEventHandler Implements IPortalItemRepository.ItemAdded
    Public Event ItemDeleted As IPortalItemRepository.ItemDeletedEventHandler Implements IPortalItemRepository.ItemDeleted
    Public Event ReportError As IPortalItemRepository.ReportErrorEventHandler Implements IPortalItemRepository.ReportError
    Public Event DataSourceChanged As IPortalItemRepository.DataSourceChangedEventHandler Implements IPortalItemRepository.DataSourceChanged

    ''' <summary>
    ''' Only stores the site; the repository stays empty until ReadItems or AttachItem fills it.
    ''' </summary>
    Public Sub New(ByVal SiteInfo As PortalSites.SiteInfo)
        Me.SiteInfo = SiteInfo
    End Sub

    Private m_name As String
    ''' <summary>
    ''' Gets or sets the name of the repository
    ''' </summary>
    ''' <value>The name of the repository</value>
    ''' <remarks></remarks>
    Public Property Name() As String Implements IPortalItemRepository.Name
        Get
            Return m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property

    Private m_attributes As New System.Collections.Generic.List(Of PortalItemRepositoryAttribute)

    ''' <summary>
    ''' Gets a list of attributes detailing a repository
    ''' </summary>
    ''' <value>The attributes detailing repositories</value>
    ''' <remarks></remarks>
    ReadOnly Property Attributes() As System.Collections.Generic.List(Of PortalItemRepositoryAttribute) Implements IPortalItemRepository.Attributes
        Get
            Return m_attributes
        End Get

    End Property

    Private m_defaultCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
    ''' <summary>
    ''' The default culture used when this repository is the source of a field
    ''' </summary>
    Property DefaultCulture() As System.Globalization.CultureInfo Implements Cybetec.IPortalItemRepository.DefaultCulture
        Get
            Return m_defaultCulture
        End Get
        Set(ByVal value As System.Globalization.CultureInfo)
            m_defaultCulture = value
        End Set
    End Property

    Private m_siteInfo As PortalSites.SiteInfo
    ''' <summary>
    ''' The site design this item repository is loaded on
    ''' </summary>
    Public Property SiteInfo() As PortalSites.SiteInfo Implements IPortalItemRepository.SiteInfo
        Get
            Return m_siteInfo
        End Get
        Set(ByVal value As PortalSites.SiteInfo)
            m_siteInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Set only by ReadItems, then used as the ItemSite column value in SaveItem and as the lookup
    ''' name in Collection.
    ''' </summary>
    Private m_siteName As String
    ReadOnly Property SiteName() As String
        Get
            Return m_siteName
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        'Denne iteraterer igennem Items.

        Return _ItemList.GetEnumerator
    End Function

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return _ItemList.SyncRoot
        End Get
    End Property

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        _ItemList.CopyTo(array, index)
    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return _ItemList.IsSynchronized
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return _ItemList.Count
        End Get
    End Property

    ''' <summary>
    ''' Removes every item whose Test fails, from _ItemList only, so name lookups and Item(Index)
    ''' still find filtered-out items. The index advances only when an item is kept, because
    ''' RemoveAt shifts the next item into the current slot.
    ''' </summary>
    Public Sub Filter(ByVal filter As PortalData.DataCollection.DataLinkTest) Implements IPortalItemRepository.Filter
        Dim index As Integer
        Dim currentItem As IPortalItem = Nothing
        Do While index < _ItemList.Count
            currentItem = CType(_ItemList(index), IPortalItem)
            If Not filter.Test(currentItem) Then
                _ItemList.RemoveAt(index)
            Else
                index += 1
            End If
        Loop
    End Sub

    Public Sub OnSelectorChanged(ByVal sender As Object, ByVal args As IPortalSelectable.SelectorChangedEventArgs) Implements IPortalItemRepository.OnSelectorChanged
        ' Forwards the selector change with the original sender but empty arguments.
        RaiseEvent DataSourceChanged(sender, EventArgs.Empty)
    End Sub

    Public ReadOnly Property Item(ByVal Index As Integer) As IPortalItem Implements IPortalItemRepository.Item
        Get
            ' Returns the Index-th entry in Hashtable enumeration order, which is not the order of
            ' _ItemList; a negative or too large Index gives Nothing after a full walk.
            Dim counter As Integer
            Dim ItemDictionaryEntery As DictionaryEntry
            For Each ItemDictionaryEntery In ItemsHashTable
                If counter = Index Then
                    Return CType(ItemDictionaryEntery.Value, IPortalItem)
                End If
                counter += 1
            Next
            Return Nothing
        End Get
    End Property

    Public Function GetItem(ByVal ID As Integer) As IPortalItem
        ' Linear scan by runtime ItemID, not by m_dbID; the earliest match in the list wins, which
        ' matters when several items share an ID such as the -4 set by AttachItem.
        For Each ItemToCheck As IPortalItem In _ItemList
            If ItemToCheck.ItemID = ID Then Return ItemToCheck
        Next

        Return Nothing

    End Function

#Region "IPortalItemRepository Members"

    Public Function CreateItem(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.CreateItem
        ' The name is made unique here and again inside AttachItem; since the new item is not yet
        ' registered, the second call keeps the same name.
        Dim AddItemTo As PortalXMLItem = New PortalXMLItem(Me)

        AddItemTo.ItemName = GenerateUniqueName(Name)

        AddItemTo.ItemSettings.SetSetting("Created", Now(), Nothing)

        AttachItem(AddItemTo)
        Return AddItemTo

    End Function

    Public Sub Add(ByVal _item As IPortalItem) Implements IPortalItemRepository.Add
        AttachItem(_item)
    End Sub

    Public Sub AttachItem(ByVal _item As IPortalItem) Implements IPortalItemRepository.AttachItem
        ' Only PortalXMLItem instances can be attached, because of the cast below.
        _ItemList.Add(_item)
        Dim _item_ As PortalXMLItem = CType(_item, PortalXMLItem)
        ' Renaming to a free name first lets Hashtable.Add below succeed; e.g. attaching an item
        ' named 'News' while 'news' is registered gives 'News_2'.
        _item_.ItemName = GenerateUniqueName(_item_.ItemName)
        ' Every attached item carries the runtime ID -4 until SaveItem inserts its row and takes a
        ' new ID from NextID.
        _item_.ItemID = -4
        _item_.ItemName_Original = _item_.ItemName
        ItemsHashTable.Add(_item_.ItemName_Original.ToLower, _item_)

        ' An item coming from another repository is taken over: its Repository now points here.
        _item_.Repository = Me

        RaiseEvent ItemAdded(Me, New PortalItemEventArgs(_item))
    End Sub

    Public Overridable Sub PrepNewItem(ByVal item As IPortalItem) Implements Cybetec.IPortalItemRepository.PrepNewItem

    End Sub

    Public Sub DetachItem(ByVal _item As IPortalItem) Implements IPortalItemRepository.DetachItem
        _ItemList.Remove(_item)

        Dim _item_ As PortalXMLItem = CType(_item, PortalXMLItem)

        ' Captured before any change: an m_dbID of -1 means the item never got a row.
        Dim IsItemInDb As Boolean = CBool(_item_.m_dbID <> -1)

        ' An item whose parent is already RemovedInherited goes on to the full detach below; the
        ' empty branch only keeps it out of the inheritance check.
        If _item_.ItemParent IsNot Nothing AndAlso (_item_.ItemParent.ItemState = PortalItemState.RemovedInherited) Then

        ElseIf PortalItemHelper.IsChildItemByproductOfInheritance(_item_) Then

            'The item was not inherited, but its descendant is an inheritance
            If _item_.ItemState <> PortalItemState.RemovedInherited Then
                ' An inheritance byproduct is only marked RemovedInherited and saved so the marker
                ' persists; it keeps its Repository, hash entry, children and parent link, no row
                ' is deleted, and only ItemDeleted is raised.
                _item_.ItemState = PortalItemState.RemovedInherited
                Me.SaveItem(_item_)
            End If
            IsItemInDb = False
            GoTo RaiseDeleted
        End If

        _item.Repository = Nothing

        ' Detaches active children one at a time through their own repository; each recursive
        ' DetachItem has to drop the child from the parent's active children, otherwise
        ' Children(0) stays the same and the loop does not end.
        Do

            Dim children As System.Collections.IList = _item.Children(PortalItemState.Active)
            If children.Count > 0 Then
                children(0).Repository.DetachItem(children.Item(0))
            Else
                Exit Do
            End If
        Loop

        ' Clearing ItemName_Original marks the item as unregistered, so a later SaveItem would add
        ' it to the hashtable again.
        If _item_.ItemName_Original <> "" Then
            Me.ItemsHashTable.Remove(_item_.ItemName_Original.ToLower)
            _item_.ItemName_Original = ""
        End If

        Dim _itemParent As IPortalItem = _item_.ItemParent
        If _itemParent IsNot Nothing Then _itemParent.DetachChild(_item_)


        'Delete from DB
        If IsItemInDb = True Then
            ' The ItemParentID condition also removes direct child rows that the active-children
            ' loop did not reach.
            Dim sql_str As String = "DELETE FROM PortalItem WHERE ItemID=" & _item_.m_dbID & " OR  ItemParentID=" & _item_.m_dbID
            PortalDB.ExecuteDBCommand(sql_str, Nothing)
        End If

RaiseDeleted:
        ' Reached both after the full detach and from the inheritance-byproduct path.
        RaiseEvent ItemDeleted(Me, New PortalItemEventArgs(_item))
    End Sub

    Public ReadOnly Property GetCommonSettings() As System.Collections.IList Implements IPortalItemRepository.GetCommonSettings
        Get
            ' A new array on each read; a String array serves as the IList the interface expects.
            Dim settings() As String = _
            {"Title", _
             "Message", _
             "Created", _
             "Changed", _
             "Pane/Name", _
             "Pane/Class", _
             "Pane/Order"}
            Return settings
        End Get
    End Property

    Public Property ItemByName(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.ItemByName
        Get
            Return GetItem(Name)
        End Get
        Set(ByVal Value As IPortalItem)
            ' AttachItem may rename the value if Name is taken, so reading ItemByName(Name)
            ' afterwards can return a different item.
            Value.ItemName = Name
            AttachItem(Value)
        End Set
    End Property

    Public ReadOnly Property NextID() As Integer
        Get
            ' Reading this property consumes an ID: the first read after construction returns 1,
            ' the next 2.
            m_lastID += 1
            Return m_lastID
        End Get
    End Property

    Protected m_lastID As Integer = 0

    ''' <summary>
    ''' Starts at -5 and counts down, so temporary IDs are -6, -7 and so on, never equal to the -4
    ''' from AttachItem or to a positive NextID value.
    ''' </summary>
    Protected m_lastTempID As Integer = -5

    Public Function AllocateTempID() As Integer Implements IPortalItemRepository.AllocateTempID
        m_lastTempID -= 1
        Return m_lastTempID
    End Function

    Public ReadOnly Property ItemByID(ByVal ID As Integer) As IPortalItem Implements IPortalItemRepository.ItemByID
        Get
            Return GetItem(ID)
        End Get
    End Property

#End Region

    Public Function GetItem(ByVal Name As String) As IPortalItem Implements IPortalItemRepository.GetItem
        ' Case-insensitive because keys are lowercased; an unknown name gives Nothing, since the
        ' Hashtable indexer returns Nothing for a missing key.
        Return CType(ItemsHashTable.Item(Name.ToLower), IPortalItem)
    End Function

    Private m_relatedRepositories As New IPortalItemRepository.RepositoryCollection
    ReadOnly Property RelatedRepositories() As IPortalItemRepository.RepositoryCollection Implements IPortalItemRepository.RelatedRepositories
        Get
            Return m_relatedRepositories
        End Get
    End Property

    ReadOnly Property Collection() As IPortalItem Implements IPortalItemRepository.Collection
        Get
            ' Looks up the item named like the site, so it depends on SiteName having been set by
            ' ReadItems.
            Return Me.ItemByName(Me.SiteName)
        End Get
    End Property

    Function GetAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal getOnly As Boolean = False) As System.Collections.IList Implements IPortalItemRepository.GetAdminFieldList
        ' Always returns a new, empty list for this repository.
        Dim l As New Collections.ArrayList
        Return l
    End Function

    Public Function SaveItem(ByVal _item As IPortalItem) As IPortalItemRepository.SaveResults Implements IPortalItemRepository.SaveItem
        Dim _item_ As PortalXMLItem = CType(_item, PortalXMLItem)

        _item_.ItemSettings.SetSetting("Changed", Now(), System.Globalization.CultureInfo.InvariantCulture)

        ' An unnamed item becomes 'Item', or 'Item_2' and so on if that name is taken.
        If _item_.ItemName = "" Then _item_.ItemName = GenerateUniqueName("")

        Dim DB_sql As String

        ' Three outcomes: an item worth saving without a row gets one inserted; an item not worth
        ' saving but with a row has it deleted and m_dbID reset; otherwise the row state is left
        ' as is.
        If PortalItemHelper.IsItemWorthSaving(_item_) = True Then
            'If the item is worth saving, but it does not already exist in db, we ensure that it is inserted, if not already.
            If _item_.m_dbID = -1 Then
                ' The batch inserts a stub row holding only the name and reads back the new
                ' identity; the UPDATE further down writes the full column set.
                DB_sql = "INSERT INTO PortalItem (ItemName) VALUES ('" & Replace(_item_.ItemName, "'", "''") & "') SELECT SCOPE_IDENTITY() AS NEWID"

                Dim dbReader As New PortalDB.PortalDBReader(DB_sql, Nothing)
                Try
                    If dbReader.reader.Read Then _item_.m_dbID = CInt(dbReader.reader.Item(0))
                    ' A new runtime ID is taken even when no identity row was read.
                    _item_.ItemID = NextID
                Finally
                    dbReader.Close()
                End Try
            End If
        ElseIf _item_.m_dbID <> -1 Then
            ' If the delete fails, the exception is dropped and m_dbID keeps its value, so the
            ' UPDATE below still targets the old row.
            Try
                DB_sql = "DELETE FROM PortalItem WHERE ItemID=" & _item_.m_dbID
                PortalDB.ExecuteDBCommand(DB_sql, Nothing)
                _item_.m_dbID = -1
            Catch ex As SqlException
            Catch ex As Exception

            End Try
        End If

        'Defines ItemParentID
        Dim ParentDBID As String
        Dim _itemParent As PortalXMLItem = CType(_item_.ItemParent, PortalXMLItem)
        ' Parents without a positive database ID, including unsaved ones at -1, are written as SQL
        ' null.
        If Not _itemParent Is Nothing AndAlso _itemParent.m_dbID > 0 Then
            ParentDBID = _itemParent.m_dbID
        Else
            ParentDBID = "null"
        End If

        'Defines ItemInherits
        Dim InheritsFromItemName As String = _item_.m_inheritsFromName


        ' Re-keys the hashtable: renaming 'News' to 'Archive' removes key 'news', and if 'archive'
        ' is taken the item becomes 'Archive_2' under key 'archive_2'. Removing the old key first
        ' lets a case-only rename such as 'News' to 'news' keep its name.
        If _item_.ItemName <> _item_.ItemName_Original Then
            'The name has been changed, remove it from repository using original name, change name and re-add it.

            If Not _item_.ItemName_Original = "" Then
                ItemsHashTable.Remove(_item_.ItemName_Original.ToLower)
            End If

            Dim newName As String = GenerateUniqueName(_item_.ItemName)
            If newName <> _item_.ItemName Then
                _item_.ItemName = newName
            End If

            _item_.ItemName_Original = _item_.ItemName
            ItemsHashTable.Add(_item_.ItemName_Original.ToLower, _item_)
        End If

        'Defines general
        If _item_.m_dbID <> -1 Then
            ' Runs only for items with a row; an empty inherits name becomes SQL null, text values
            ' are quoted by doubling apostrophes, and the settings XML goes in as an NText
            ' parameter.
            DB_sql = "UPDATE PortalItem SET " & _
                "ItemName='" & Replace(_item_.m_itemName, "'", "''") & "'," & _
                "ItemSite='" & Replace(SiteName, "'", "''") & "'," & _
                "ItemParentID=" & ParentDBID & "," & _
                "ItemInherits=" & IIf(InheritsFromItemName <> "", "'" & Replace(InheritsFromItemName, "'", "''") & "'", "null") & "," & _
                "ItemClassASPFilename='" & Replace(_item_.m_itemPaneClass, "'", "''") & "'," & _
                "ItemRolesAccess='" & Replace(_item_.ItemRoles(IPortalItem.Roles.ROLE_ACCESS), "'", "''") & "', " & _
                "ItemRolesEdit='" & Replace(_item_.ItemRoles(IPortalItem.Roles.ROLE_EDIT), "'", "''") & "', " & _
                "ItemRolesAdmin='" & Replace(_item_.ItemRoles(IPortalItem.Roles.ROLE_ADMIN), "'", "''") & "', " & _
                "ItemOrder=" & _item_.m_itemIndex & ", " & _
                "ItemSettingsBLOB=@Settings " & _
                "WHERE ItemID=" & _item_.m_dbID

            ' Opens a separate connection for the update and closes it in Finally even when the
            ' command fails.
            Dim _Connection As SqlClient.SqlConnection = PortalDB.GetPortalSQLConnection("Portal")
            Dim cmd As New SqlCommand(DB_sql, _Connection)

            Dim parm As New SqlParameter("@Settings", SqlDbType.NText)
            parm.Value = CType(_item_.ItemSettings, PortalXMLItemSettings).GetXML
            cmd.Parameters.Add(parm)
            _Connection.Open()
            Try
                cmd.ExecuteNonQuery()
            Finally
                _Connection.Close()
            End Try
        End If
        ' Success is returned on every path that reaches here, including after a swallowed delete
        ' error.
        Return IPortalItemRepository.SaveResults.Success
    End Function

    ''' <summary>
    ''' No-op hooks that derived classes can override around a batch of saves.
    ''' </summary>
    Public Overridable Sub BeginMultipleSave() Implements IPortalItemRepository.BeginMultipleSave

    End Sub

    Public Overridable Sub EndMultipleSave() Implements IPortalItemRepository.EndMultipleSave

    End Sub

    Public Sub ReadItems(ByVal siteName As String)
        Dim _itemParent As PortalXMLItem
        Dim _item As PortalXMLItem
        Try
            Dim dbReader As PortalDB.PortalDBReader
            ' Loads only rows whose ItemSite equals siteName exactly.
            dbReader = New PortalDB.PortalDBReader("SELECT * FROM PortalItem WHERE ItemSite='" & Replace(siteName, "'", "''") & "'", Nothing)

            ' The site name is recorded only if the reader was created. A failing query or row
            ' goes on to the caller, which then caches no repository.
            m_siteName = siteName

            Try
            Do While dbReader.reader.Read
                _item = New PortalXMLItem(Me)
                LoadItemFromReader(dbReader.reader, _item)
                _item.ItemName_Original = _item.ItemName

                ' Hashtable.Add throws when an earlier row's name differs only by case; the catch
                ' skips the key, so such an item stays in _ItemList but cannot be found by name.
                Try
                    _ItemList.Add(_item)
                    ItemsHashTable.Add(_item.ItemName_Original.ToLower, _item)
                Catch ex As Exception
                End Try

            Loop

            Finally
                dbReader.Close()
            End Try

        Catch ex As Exception
            ' Any failure while reading is rethrown with the site name, keeping the original as
            ' InnerException.
            Throw New Exception(String.Format("Items of site '{0}' could not be read.", siteName), ex)
        End Try

        Dim rootitems As New ArrayList
        ' Connect all parent with children
        For Each _item In _ItemList
            For Each _itemParent In _ItemList

                If _item.m_dbParentID > 0 And _item.m_dbParentID = _itemParent.m_dbID Then
                    _itemParent.AttachChild(_item)
                End If
            Next
            If _item.ItemParent Is Nothing Then
                rootitems.Add(_item)
            End If
        Next

        ' Connect all attributes and inheritas from root and down
        For Each _item In rootitems
            ' Inheritance is connected only after all parent links exist, starting from each root.
            PortalItemHelper.ConnectInheritance(_item, Inheritance.ConnectAll)
        Next

    End Sub

    Public Shared Sub RemoveItems(ByVal siteName As String)
        ' Deletes the site's rows and those of sites named siteName followed by '$' and anything
        ' else; e.g. 'Shop' also matches 'Shop$2'.
        PortalDB.ExecuteDBCommand("DELETE FROM PortalItem WHERE ItemSite='" & Replace(siteName, "'", "''") & "' or ItemSite LIKE '" & Replace(siteName, "'", "''") & "$%'", Nothing)
    End Sub

    Private Sub LoadItemFromReader(ByVal reader As SqlClient.SqlDataReader, ByVal item As PortalXMLItem)
        Dim utf8 As New System.Text.UTF8Encoding
        ' Runtime IDs follow read order, 1, 2, 3 on a fresh repository, independent of the
        ' database ItemID.
        item.ItemID = NextID
        item.m_dbID = CInt(reader.Item("ItemID"))
        item.m_itemName = CType(reader.Item("ItemName").ToString(), String)
        ' A null parent is stored as 0, which ReadItems treats as a root.
        If reader.Item("ItemParentID") Is System.DBNull.Value Then
            item.m_dbParentID = 0
        Else
            item.m_dbParentID = CInt(reader("ItemParentID"))
        End If
        item.m_itemPaneClass = CType(reader.Item("ItemClassASPFilename").ToString, String)
        item.m_inheritsFromName = CType(reader.Item("ItemInherits").ToString, String)

        ' Settings XML is loaded only when present; otherwise the item keeps the settings it was
        ' constructed with.
        If Not reader("ItemSettingsBLOB") Is DBNull.Value Then CType(item.ItemSettings, PortalXMLItemSettings).LoadXML(CStr(reader("ItemSettingsBLOB")))

        item.ItemRoles(IPortalItem.Roles.ROLE_ACCESS) = CType(reader("ItemRolesAccess").ToString, String)
        item.ItemRoles(IPortalItem.Roles.ROLE_EDIT) = CType(reader("ItemRolesEdit").ToString, String)
        item.ItemRoles(IPortalItem.Roles.ROLE_ADMIN) = CType(reader("ItemRolesAdmin").ToString, String)

        item.m_itemIndex = CInt(reader.Item("ItemOrder"))
    End Sub

    Public Function GenerateUniqueName(ByVal base As String) As String

        ' With the name taken, 'News' gives 'News_2' and 'Report_9' gives 'Report_10', while
        ' 'Item_0' or 'A_B' get '_2' appended because Val of the last part is not above 0. The
        ' loop repeats until the lowercased candidate is free.
        If base = "" Then base = "Item"
        Dim candidate As String = base

        ' Determine if item name is already used. Ignore casing.
        Do While Not ItemsHashTable.Item(candidate.ToLower) Is Nothing
            Dim parts() As String = CType(candidate, String).Split(CType("_", Char))
            If parts.Length > 1 And Val(parts(parts.Length - 1)) > 0 Then
                candidate = ""
                For i As Integer = 0 To parts.Length - 2
                    candidate += parts(i) & "_"
                Next
                candidate = candidate & (Val(parts(parts.Length - 1)) + 1)
            Else
                candidate = candidate & "_2"
            End If
        Loop
        Return candidate
    End Function
#Region " IPortalItemRepository Members "

    Private m_sourceItem As IPortalItem = Nothing
    Public Property Source() As IPortalItem Implements IPortalItemRepository.Source
        Get
            Return m_sourceItem
        End Get
        Set(ByVal Value As IPortalItem)
            m_sourceItem = Value
        End Set
    End Property

    Function BuildFromItem(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal options As IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean Implements IPortalItemRepository.BuildFromItem
        Return False
    End Function

    Function BuildRef(ByVal ID As Integer, ByVal context As PortalData.DataContext) As String Implements IPortalItemRepository.BuildRef
        Dim src As IPortalItem = Me.Source

        If src IsNot Nothing Then
            ' Prefixes the refs of the source chain; e.g. with a Source item of ID 3 in a
            ' repository that has no Source, ID 7 gives '3/7'.
            Return src.Repository.BuildRef(src.ItemID, context) & "/" & ID
        Else
            Return ID
        End If
    End Function

    Function ResolveRef(ByVal Ref As String, ByVal context As PortalData.DataContext) As IPortalItem Implements IPortalItemRepository.ResolveRef
        ' Only the first segment is resolved here; e.g. '3/7' finds item 3 by ItemID, builds a
        ' repository from it and resolves '7' there.
        Dim slash As Integer = Ref.IndexOf("/")
        Dim itemid As Integer
        Dim rest As String = Nothing

        Try
            If slash >= 0 Then
                itemid = CInt(Ref.Substring(0, slash))
                rest = Ref.Substring(slash + 1)
            Else
                itemid = CInt(Ref)
            End If
        Catch ex As Exception
            ' A non-numeric first segment yields Nothing instead of an exception.
            Return Nothing
        End Try

        Dim foundItem As IPortalItem = ItemByID(itemid)

        If foundItem Is Nothing Then Return Nothing

        If rest Is Nothing Then Return foundItem

        Dim repo As IPortalItemRepository = PortalData.DataCollection.BuildRepositoryFromItem(foundItem, context, Nothing, Nothing, 0)

        If repo Is Nothing Then Return Nothing

        Return repo.ResolveRef(rest, context)
    End Function

#End Region
End Class
