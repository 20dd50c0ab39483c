' Copies, links, serializes and locates portal items, which form parent/child trees and can also
' inherit from another item, possibly one held in a related repository. Inheritance links are
' stored as dotted names: FindItem resolves a name such as "Classes.Menu" by walking
' RelatedRepositories from "Self", and InheritanceName builds that name back from an item.
' Copying, pasting and XML import first build the whole copied tree with inheritance left
' unconnected, then call ConnectInheritance once on the root, which also creates placeholder
' children for inherited children that have no counterpart. IsItemWorthSaving lets callers skip
' placeholders that add nothing to what they inherit. The clipboard helpers share state only
' through three session selectors, which CopyToClipboard or CopyAllToClipboard write and
' IsPasteValid and PasteFromClipboard read.
Option Explicit On

Imports System
Imports System.Collections
Imports System.Xml
Imports System.Text

''' <summary>
''' Every member is Shared. The only state outside the session selectors and the repositories is the
''' shared CultureDontCare instance.
''' </summary>
Public Class PortalItemHelper

    ''' <summary>
    ''' Walks the InheritsFrom chain from the item itself and stops at the first item with a
    ''' non-empty ItemPaneClass. A Nothing pane class compares equal to "" in VB, so it is skipped
    ''' too. Example: A with an empty class inherits B with "x.ascx", so the result is "x.ascx". The
    ''' result is Nothing when the chain ends without a class or when item is Nothing.
    ''' </summary>
    Public Shared Function ResolveItemPaneClass(ByVal item As IPortalItem) As String
        Do Until item Is Nothing OrElse item.ItemPaneClass <> ""
            item = item.InheritsFrom
        Loop
        Return If(item Is Nothing, Nothing, item.ItemPaneClass)
    End Function

    ''' <summary>
    ''' Builds the pane for context.Item from the resolved pane class. Names ending in ".ascx" (any
    ''' case) are loaded as user controls, and any other name is treated as a .NET type name. The
    ''' pane is stored in context.Pane, given its context when it supports IPortalItemControl, and
    ''' added under parentCtrl when both are Controls. The caller must add it itself when parentCtrl
    ''' is not a Control.
    ''' </summary>
    Public Shared Function LoadControl(ByVal context As PortalData.DataContext,
                                       ByVal parentCtrl As Object,
                                       ByVal p As System.Web.UI.Page)
        Dim itemPaneClass As String
        Dim itemPane As Object = Nothing

        itemPaneClass = ResolveItemPaneClass(context.Item)
        ' With no pane class anywhere in the inheritance chain, the function leaves before
        ' context.Pane is touched.
        If itemPaneClass = "" Then Exit Function

        ' The Length > 4 check keeps Substring(Length - 5) in range. For "a.ascx" (length 6),
        ' Substring(1) gives ".ascx".
        If itemPaneClass.Length > 4 _
        AndAlso itemPaneClass.Substring(itemPaneClass.Length - 5).ToLower = ".ascx" Then
            itemPane = p.LoadControl(itemPaneClass)
        Else
            Dim ns As String = Nothing
            ' The False arguments make an unknown type name yield Nothing instead of an exception,
            ' and the lookup is case-sensitive.
            Dim itemtype As Type = Type.GetType(itemPaneClass, False, False)
            If Not itemtype Is Nothing Then
                ' The type must expose a public parameterless constructor for this invocation to
                ' work.
                itemPane = itemtype.GetConstructor(New Type() {}).Invoke(New Object() {})
            End If
        End If
        context.Pane = itemPane

        If TypeOf (itemPane) Is IPortalItemControl Then
            ' PaneContext is what FindRelatedPane and FindRelatedPaneBelow read to match a control
            ' to an item name.
            CType(itemPane, IPortalItemControl).PaneContext = context
        End If

        If itemPane IsNot Nothing AndAlso TypeOf (itemPane) Is System.Web.UI.Control Then
            ' The ID is set before the control is added, so the parent sees the final ID when the
            ' child joins its Controls collection.
            itemPane.ID = PortalHelper.PaneID("p", context.Item)
            If parentCtrl IsNot Nothing AndAlso TypeOf (parentCtrl) Is System.Web.UI.Control Then
                parentCtrl.Controls.Add(itemPane)
            End If
        End If
        Return itemPane
    End Function

    ''' <summary>
    ''' Separates a setting name from its culture inside a stored key, as in "Title:en".
    ''' SplitSettingCulture takes such keys apart and ImportFromXML builds them.
    ''' </summary>
    Public Const CultureSeparator As String = ":"

    ''' <summary>
    ''' Shared culture built from an empty name. CloneSettings and ExportToXML pass it to
    ''' FindSetting when the key already carries its own culture suffix.
    ''' </summary>
    Public Shared CultureDontCare As New Globalization.CultureInfo("")

    ''' <summary>
    ''' Follows ItemParent up to the root and returns the root's name. The item must not be Nothing.
    ''' </summary>
    Public Shared Function DetermineSiteNameFromItemParentage(ByVal item As IPortalItem) As String
        Do Until item.ItemParent Is Nothing
            item = item.ItemParent
        Loop
        Return item.ItemName
    End Function

    ''' <summary>
    ''' Scans exactly two levels: the active top-level items of rep.Collection, then each one's
    ''' active children. A child is kept when its SubType is missing, empty or exactly "Page". Items
    ''' nested deeper are never inspected.
    ''' </summary>
    Public Shared Function GetPages(ByVal rep As IPortalItemRepository) As IList

        Dim alist As New ArrayList
        Dim subitem As IPortalItem
        Dim pageitem As IPortalItem
        Dim subtype As String

        For Each subitem In rep.Collection.Children(PortalItemState.Active)
            For Each pageitem In subitem.Children(PortalItemState.Active)
                subtype = GetSubType(pageitem)

                ' A Nothing SubType equals "" here. Or evaluates both sides, which is harmless for
                ' these two string tests.
                If subtype = "" _
                Or subtype = "Page" Then
                    alist.Add(pageitem)
                End If

            Next
        Next
        Return alist
    End Function

    ''' <summary>
    ''' Pre-order save: each item is saved before its children, and children of every state,
    ''' including removed ones, are included.
    ''' </summary>
    Private Shared Sub _SaveRecursive(ByVal item As IPortalItem)
        item.Save()
        For Each item In item.Children(PortalItemState.All)
            _SaveRecursive(item)
        Next
    End Sub

    ''' <summary>
    ''' The Finally block makes sure EndMultipleSave runs even when one Save throws, so the
    ''' repository's batch mode is always closed.
    ''' </summary>
    Public Shared Sub SaveRecursive(ByVal item As IPortalItem)
        item.Repository.BeginMultipleSave()
        Try
            _SaveRecursive(item)
        Finally
            item.Repository.EndMultipleSave()
        End Try
    End Sub

    ''' <summary>
    ''' For each source item, creates a same-named child under destItem, copies its properties and
    ''' settings, optionally saves it, then repeats for the source's children with the new item as
    ''' destination. Only the top-level copies are returned; the deeper copies hang under them.
    ''' </summary>
    Private Shared Function ImportCopyWithChildrenRecursive(ByVal destItem As IPortalItem, ByVal itemlist As IList, ByVal save As Boolean) As IList

        Dim list As New ArrayList
        Dim children As IList
        Dim srcItem As IPortalItem
        Dim newItem As IPortalItem
        For Each srcItem In itemlist
            newItem = destItem.CreateChildItem(srcItem.ItemName)
            ' Inheritance is copied by name only and not connected here. The target may be part of
            ' the tree still being copied, so callers connect once after the whole tree exists.
            PortalItemHelper.Clone(newItem, srcItem, Inheritance.NoConnect)
            If save Then newItem.Save()
            list.Add(newItem)
            children = srcItem.Children(PortalItemState.All)
            If children.Count > 0 Then
                ImportCopyWithChildrenRecursive(newItem, children, save)
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' After the whole tree is copied, a single ConnectInheritance on destItem reaches the new
    ''' children through ConnectInheritanceChildren when the ChildrenConnect flag bits are set.
    ''' </summary>
    Public Shared Function ImportCopyWithChildren(ByVal destItem As IPortalItem, ByVal itemlist As IList, ByVal save As Boolean, Optional ByVal connect As Inheritance = Inheritance.ConnectAll) As IList

        Dim list = ImportCopyWithChildrenRecursive(destItem, itemlist, save)
        If connect <> Inheritance.NoConnect Then ConnectInheritance(destItem, connect)
        Return list
    End Function

    ''' <summary>
    ''' Copies one source item as a new top-level item of destRep, copies its descendants under it,
    ''' then connects inheritance from the new root. Returns the new root, not the list of children.
    ''' </summary>
    Public Shared Function ImportCopyWithChildren(ByVal destRep As IPortalItemRepository, ByVal srcItem As IPortalItem, ByVal save As Boolean, ByVal connect As Inheritance) As IPortalItem
        Dim destItem = destRep.CreateItem(srcItem.ItemName)
        PortalItemHelper.Clone(destItem, srcItem, Inheritance.NoConnect)
        If save Then destItem.Save()
        Dim children = srcItem.Children(PortalItemState.All)
        If children.Count > 0 Then
            Dim list = ImportCopyWithChildrenRecursive(destItem, children, save)
        End If
        If connect <> Inheritance.NoConnect Then ConnectInheritance(destItem, connect)
        Return destItem
    End Function

    ''' <summary>
    ''' Copies every setting key, including inherited ones, from srcItem to destItem. The value of
    ''' each key is looked up under the full key, and it is stored under the bare name with the
    ''' culture taken from the key.
    ''' </summary>
    Public Shared Sub CloneSettings(ByVal destItem As IPortalItem, ByVal srcItem As IPortalItem)
        Dim key As String

        Dim alist As ICollection = srcItem.ItemSettings(True)
        ' The upper bound is Count - 1, so an empty settings collection gives a zero-length array
        ' and the loop does nothing.
        Dim alist2(alist.Count - 1) As String

        alist.CopyTo(alist2, 0)
        ' Sorting puts a bare key such as "Title" before its culture variants such as "Title:de",
        ' so the bare value is written first.
        Array.Sort(alist2)

        Dim value As Object
        Dim settingName As String
        Dim cultureName As String
        Dim culture As Globalization.CultureInfo

        For Each key In alist2
            settingName = Nothing
            cultureName = ""
            culture = CultureDontCare
            ' "Title:de" gives settingName "Title" and cultureName "de". A key without a separator
            ' leaves cultureName as "", so the value is stored under the culture built from the
            ' empty name.
            SplitSettingCulture(key, settingName, cultureName)
            value = Nothing
            If srcItem.ItemSettings.FindSetting(key, value, True, culture) Then
                Try
                    ' If CultureInfo rejects cultureName, the exception is caught and only that
                    ' one setting is left uncopied; the loop goes on with the next key.
                    culture = New Globalization.CultureInfo(cultureName)
                    destItem.ItemSettings.SetSetting(settingName, value, culture)
                Catch
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Overwrites destItem with srcItem's inheritance name, pane class, state, order, the three
    ''' indexed values and settings. Clearing first means no earlier setting of destItem survives.
    ''' The settings are copied with inherited values included, so the copy holds flattened values.
    ''' </summary>
    Public Shared Sub Clone(ByVal destItem As IPortalItem, ByVal srcItem As IPortalItem, ByVal connect As Inheritance)
        destItem.ItemSettings.Clear()

        destItem.InheritsFromName = srcItem.InheritsFromName
        If connect <> Inheritance.NoConnect Then ConnectInheritance(destItem, connect)
        destItem.ItemPaneClass = srcItem.ItemPaneClass
        destItem.ItemState = srcItem.ItemState
        destItem.ItemOrder = srcItem.ItemOrder
        ' Indexes 0, 1 and 2 are the values that ExportToXML writes as role_access, role_edit and
        ' role_admin.
        destItem(0) = srcItem(0)
        destItem(2) = srcItem(2)
        destItem(1) = srcItem(1)
        PortalItemHelper.CloneSettings(destItem, srcItem)

    End Sub

    ''' <summary>
    ''' Does nothing when the item already inherits from this exact object (reference comparison).
    ''' Before re-linking an item that had a base, all its children are detached. ConnectAll then
    ''' rebuilds placeholder children for the new base's active children.
    ''' </summary>
    Public Shared Sub SetInheritance(ByVal inheritorItem As IPortalItem, ByVal inheritedItem As IPortalItem)

        If inheritorItem.InheritsFrom IsNot inheritedItem Then
            If inheritorItem.InheritsFrom IsNot Nothing Then
                For Each child As IPortalItem In inheritorItem.Children(PortalItemState.All)
                    inheritorItem.DetachChild(child)
                Next
            End If
            inheritorItem.InheritsFrom = inheritedItem
            ConnectInheritance(inheritorItem, Inheritance.ConnectAll)
        End If

    End Sub

    ''' <summary>
    ''' Returns False, changing nothing, when the source repository has no item of that name.
    ''' Otherwise it reuses or creates the same-named item in the inheritor repository and links it.
    ''' Neither item is saved here.
    ''' </summary>
    Public Shared Function EnsureInheritance(ByVal inheritorItems As IPortalItemRepository, ByVal inheritedItems As IPortalItemRepository, ByVal itemName As String) As Boolean

        Dim inheritedItem = inheritedItems(itemName)
        If inheritedItem Is Nothing Then Return False

        Dim inheritorItem = inheritorItems(itemName)
        If inheritorItem Is Nothing Then inheritorItem = inheritorItems.CreateItem(itemName)
        SetInheritance(inheritorItem, inheritedItem)
        Return True
    End Function

    ''' <summary>
    ''' Copies the item's own settings (False excludes inherited values) up into its base item,
    ''' overwriting the base's values for those keys. Items without a base are left alone, and the
    ''' base is not saved here.
    ''' </summary>
    Public Shared Sub MergeInheritedSettings(ByVal item As IPortalItem)
        If item.InheritsFrom Is Nothing Then Exit Sub

        Dim key As String
        Dim value As Object
        For Each key In item.ItemSettings(False)
            value = Nothing
            If item.ItemSettings.FindSetting(key, value, False, Nothing) Then
                item.InheritsFrom.ItemSettings.SetSetting(key, value, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Connects each existing child, then finds which active children of the parent's base have no
    ''' counterpart. Example: P inherits B, B has active children X and Y, and P only has a child
    ''' inheriting X. That leaves Y missing, and with ConnectMissing set a child "Y" inheriting B's
    ''' Y is created. Returns False if any connection failed.
    ''' </summary>
    Public Shared Function ConnectInheritanceChildren(ByVal item As IPortalItem, ByVal connect As Inheritance)

        Dim completeconnect As Boolean = True
        Dim subitem As IPortalItem
        Dim connectedsubitems As New ArrayList

        ' Children of every state count, so a child marked RemovedInherited still claims its base
        ' and keeps it from being re-created.
        connectedsubitems.AddRange(item.Children(PortalItemState.All))
        Dim missingitems As New ArrayList
        ' Only active base children are candidates, so inactive ones in the base never get
        ' placeholders.
        If item.InheritsFrom IsNot Nothing Then missingitems.AddRange(item.InheritsFrom.Children(PortalItemState.Active))

        For Each subitem In connectedsubitems
            If ConnectInheritance(subitem, connect) Then
                If subitem.InheritsFrom IsNot Nothing AndAlso missingitems.Contains(subitem.InheritsFrom) Then
                    missingitems.Remove(subitem.InheritsFrom)
                End If
            Else
                completeconnect = False
            End If
        Next
        ' Placeholders are added only when every existing child connected. The And is a bit test
        ' on the Inheritance flags.
        If completeconnect AndAlso (connect And Inheritance.ConnectMissing) Then
            Dim newitem As IPortalItem
            For Each subitem In missingitems
                newitem = item.CreateChildItem(subitem.ItemName)
                newitem.InheritsFrom = subitem
                ' A temporary ID is taken from the repository because the placeholder is not saved
                ' here.
                newitem.ItemID = newitem.Repository.AllocateTempID()
                ' InheritsFrom is already set on the new item, so only its children still need
                ' connecting. Any failure below clears completeconnect.
                completeconnect = completeconnect And ConnectInheritanceChildren(newitem, connect)
            Next
        End If
        Return completeconnect
    End Function

    ''' <summary>
    ''' True when the item's base is a child of its parent's base, meaning the item mirrors a child
    ''' that the parent inherited, like the placeholders made by ConnectInheritanceChildren.
    ''' Example: P inherits B, and P.Y inherits B.Y, gives True. P.Y inheriting an unrelated Z gives
    ''' False.
    ''' </summary>
    Public Shared Function IsChildItemByproductOfInheritance(ByVal item As IPortalItem) As Boolean
        If item.InheritsFrom Is Nothing _
        OrElse item.ItemParent Is Nothing _
        OrElse item.ItemParent.InheritsFrom Is Nothing _
        OrElse item.ItemParent.InheritsFrom IsNot item.InheritsFrom.ItemParent Then
            Return False

        Else
            Return True

        End If

    End Function

    ''' <summary>
    ''' Short-circuits on the first child, of any state, that IsItemWorthSaving accepts. This makes
    ''' the check recursive through IsItemWorthSaving.
    ''' </summary>
    Public Shared Function HasChildrenWorthSaving(ByVal item As IPortalItem) As Boolean
        Dim children = item.Children(PortalItemState.All)

        Dim child As IPortalItem
        For Each child In children
            If IsItemWorthSaving(child) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Placeholders are worth saving only when they differ from their base or hide it. Any other
    ''' item is worth saving unless it is marked RemovedInherited.
    ''' </summary>
    Public Shared Function IsItemWorthSaving(ByVal item As IPortalItem) As Boolean

        If IsChildItemByproductOfInheritance(item) Then
            ' Compare if the item differs from its inheritance. If so, it should be saved in the DB
            Dim olditem As IPortalItem = item.InheritsFrom
            Dim settingname As String

            ' False lists only the item's own settings, not values it inherits.
            Dim settingnames As ICollection = item.ItemSettings(False)

            Dim settingcount = settingnames.Count
            For Each settingname In settingnames

                ' Only exact names are discounted, so a culture-suffixed key such as "Created:en"
                ' still counts as a difference.
                Select Case settingname
                    Case "Created", "Changed", "Owner" 'IGNORE
                        settingcount -= 1
                End Select
            Next

            If item.ItemState = PortalItemState.RemovedInherited _
            OrElse item.ItemOrder <> olditem.ItemOrder _
            OrElse (item.ItemPaneClass <> olditem.ItemPaneClass AndAlso item.ItemPaneClass <> "") _
            OrElse item(0) <> olditem(0) OrElse item(2) <> olditem(2) OrElse item(1) <> olditem(1) _
            OrElse settingcount > 0 OrElse HasChildrenWorthSaving(item) Then
                Return True
            End If

            Return False

        Else

            ' A RemovedInherited item that is not a placeholder hides nothing and is not kept.
            If item.ItemState = PortalItemState.RemovedInherited Then Return False

            Return True
        End If

    End Function

    ''' <summary>
    ''' Does nothing when the name is unchanged. Otherwise it re-links the item and saves its
    ''' subtree.
    ''' </summary>
    Public Shared Sub ChangeItemInheritance(ByVal item As IPortalItem, ByVal inheritsfromname As String)

        If inheritsfromname <> item.InheritsFromName Then

            ' A placeholder that gets a new base would leave its old base child uncovered, and
            ' ConnectInheritanceChildren would re-create it. The "Deleted" item inheriting the old
            ' base and marked RemovedInherited claims that base child and keeps it hidden.
            If IsChildItemByproductOfInheritance(item) Then
                Dim delItem = item.Repository.CreateItem("Deleted")
                delItem.InheritsFrom = item.InheritsFrom
                delItem.ItemState = PortalItemState.RemovedInherited
                item.ItemParent.AttachChild(delItem)
                PortalItemHelper.SaveRecursive(delItem)
            End If

            item.InheritsFromName = inheritsfromname
            ConnectInheritance(item, Inheritance.ConnectAll)
            PortalItemHelper.SaveRecursive(item)

        End If

    End Sub

    ''' <summary>
    ''' Resolves a dotted name: every segment but the last names a related repository, and the last
    ''' names the item. Example: "Classes.Menu" goes Self, then RelatedRepositories("Classes"), then
    ''' item "Menu". Returns Nothing as soon as a hop is missing.
    ''' </summary>
    Public Shared Function FindItem(ByVal itemname As String, ByVal rep As IPortalItemRepository) As IPortalItem
        Dim path = itemname.Split(CChar("."))
        Dim i As Integer

        ' Lookups always start from the repository's "Self" relation, even for undotted names.
        rep = rep.RelatedRepositories("Self")

        If path.Length > 1 Then
            For i = 0 To path.Length - 2
                rep = rep.RelatedRepositories(path(i))
                If rep Is Nothing Then Return Nothing
            Next
            Return rep(path(path.Length - 1))
        Else
            Return rep(itemname)

        End If

    End Function

    ''' <summary>
    ''' Depth-first search below frompane for the first control whose PaneContext item has the given
    ''' name. Each control is checked before its own descendants. ignorepane and its subtree are
    ''' skipped only at this top level, because the recursive call passes no ignorepane. Returns
    ''' Nothing when no match exists.
    ''' </summary>
    Public Shared Function FindRelatedPaneBelow(ByVal frompane As System.Web.UI.Control, ByVal itemname As String, Optional ByVal ignorepane As System.Web.UI.Control = Nothing)

        Dim itempane As System.Web.UI.Control
        Dim subpane As System.Web.UI.Control
        Dim returnedpane As Object

        itempane = Nothing
        If frompane IsNot Nothing Then
            For Each subpane In frompane.Controls
                If subpane IsNot ignorepane Then
                    If TypeOf (subpane) Is IPortalItemControl AndAlso CType(subpane, IPortalItemControl).PaneContext IsNot Nothing Then
                        Dim context = CType(subpane, IPortalItemControl).PaneContext
                        Dim ctxitem = context.Item
                        If ctxitem IsNot Nothing AndAlso ctxitem.ItemName = itemname Then
                            Return subpane
                        End If
                    End If

                    returnedpane = FindRelatedPaneBelow(subpane, itemname)
                    If returnedpane IsNot Nothing Then Return returnedpane
                End If
            Next
        End If
        Return itempane
    End Function

    ''' <summary>
    ''' Checks frompane, then its descendants, then climbs to the parent. The subtree just searched
    ''' is passed as ignorepane so it is not searched again. The result is the match nearest to
    ''' frompane going outward, or Nothing once the top of the control tree is passed.
    ''' </summary>
    Public Shared Function FindRelatedPane(ByVal frompane As System.Web.UI.Control, ByVal itemname As String, Optional ByVal ignorepane As System.Web.UI.Control = Nothing)

        If frompane Is Nothing Then Return Nothing

        If TypeOf (frompane) Is IPortalItemControl AndAlso CType(frompane, IPortalItemControl).PaneContext IsNot Nothing Then
            Dim context = CType(frompane, IPortalItemControl).PaneContext
            Dim ctxitem = context.Item
            If ctxitem IsNot Nothing AndAlso ctxitem.ItemName = itemname Then
                Return frompane
            End If
        End If

        Dim itempane = FindRelatedPaneBelow(frompane, itemname, ignorepane)
        If itempane IsNot Nothing Then Return itempane

        If frompane.Parent IsNot Nothing Then
            Return FindRelatedPane(frompane.Parent, itemname, frompane)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Resolves InheritsFromName only while InheritsFrom is still Nothing, so an already linked
    ''' item keeps its base. Returns False when the named base cannot be found, and in that case
    ''' children are not connected. The result of connecting children is not part of the return
    ''' value.
    ''' </summary>
    Public Shared Function ConnectInheritance(ByVal item As IPortalItem, Optional ByVal connect As Inheritance = Inheritance.ConnectAll) As Boolean
        'ITEMS ARE THREATED AS TREE INSTEAD OF TYPEDEF IN THE CASE OF INHERITANCE

        If connect <> Inheritance.NoConnect AndAlso item.InheritsFrom Is Nothing AndAlso item.InheritsFromName <> "" Then
            ' First connect immediate object.
            Dim InheritsFrom As IPortalItem = FindItem(item.InheritsFromName, item.Repository)
            If InheritsFrom Is Nothing Then
                Return False
            End If
            item.InheritsFrom = InheritsFrom
        End If

        ' The And is a bit test; any set ConnectChildren bit counts as True.
        If connect And Inheritance.ConnectChildren Then
            ConnectInheritanceChildren(item, connect)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Reverse of FindItem: gives the dotted name under which item's repository is reachable from
    ''' relativeToItem's repository. A breadth-first queue finds the shortest prefix first. Example:
    ''' item "Menu" in the repository related as "Classes" gives "Classes.Menu", and an item in the
    ''' same repository, reached through "Self", gives just its name.
    ''' </summary>
    Public Shared Function InheritanceName(ByVal item As IPortalItem, ByVal relativeToItem As IPortalItem) As String

        If item Is Nothing _
        OrElse relativeToItem Is Nothing _
        OrElse relativeToItem.Repository Is Nothing _
            Then Return Nothing

        Dim pair As DictionaryEntry
        Dim list As New ArrayList
        Dim current As NameValue
        For Each pair In relativeToItem.Repository.RelatedRepositories
            list.Add(New NameValue(CStr(pair.Key), pair.Value))
        Next

        Do While list.Count > 0
            current = list(0)
            list.RemoveAt(0)

            ' The match is by repository reference, not by name.
            If CType(current.Value, IPortalItemRepository) Is item.Repository Then
                If current.Name = "Self" Then
                    Return item.ItemName
                Else
                    Return current.Name & "." & item.ItemName
                End If
            Else
                For Each pair In CType(current.Value, IPortalItemRepository).RelatedRepositories
                    If current.Name <> "Self" Then
                        list.Add(New NameValue(current.Name & "." & CStr(pair.Key), pair.Value)) ' Only possible recursivity is through Self
                    End If
                Next
            End If

        Loop

        ' Unreachable repositories yield a "Missing." prefix. FindItem resolves such a name only
        ' if a relation named "Missing" exists.
        Return "Missing." & item.ItemName
    End Function

    ''' <summary>
    ''' Reads the "SubType" setting with Nothing as the default. GetPages and GetSubItem treat that
    ''' the same as "".
    ''' </summary>
    Public Shared Function GetSubType(ByVal item As IPortalItem) As String
        Return item.Value("SubType", Nothing)
    End Function

    Public Shared Sub SetSubType(ByVal item As IPortalItem, ByVal typeName As String)
        item.ItemSettings.SetSetting("SubType", typeName, System.Globalization.CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' Example: typeName "News" creates child "__News" with SubType and Title both "News". The item
    ''' is not saved here.
    ''' </summary>
    Public Shared Function CreateSubItem(ByVal parentItem As IPortalItem, ByVal typeName As String) As IPortalItem
        Dim item = parentItem.CreateChildItem("__" & typeName)
        item.ItemSettings.SetSetting("SubType", typeName, System.Globalization.CultureInfo.InvariantCulture)
        item.ItemSettings.SetSetting("Title", typeName, System.Globalization.CultureInfo.InvariantCulture)
        Return item
    End Function

    ''' <summary>
    ''' Returns the first active child whose SubType matches typeName, ignoring case. With
    ''' createIfNeeded it instead creates one, links it to classname, and saves it. The optional
    ''' names only affect a newly created item.
    ''' </summary>
    Public Shared Function GetSubItem(ByVal parentItem As IPortalItem, ByVal typeName As String, _
                                Optional ByVal createIfNeeded As Boolean = False, _
                                Optional ByVal classname As String = Nothing, _
                                Optional ByVal aspfilename As String = Nothing) As IPortalItem
        Dim item As IPortalItem

        For Each item In parentItem.Children(PortalItemState.Active)
            If String.Compare(GetSubType(item), typeName, True) = 0 Then
                Return item
            End If
        Next

        If createIfNeeded Then
            item = CreateSubItem(parentItem, typeName)
            item.InheritsFromName = classname
            PortalItemHelper.ConnectInheritance(item, Inheritance.ConnectAll)
            ' The file name is used as pane class only when aspfilename is given and classname did
            ' not resolve to a base. A Nothing classname counts as "", so ConnectInheritance makes
            ' no link then.
            If item.InheritsFrom Is Nothing And aspfilename Is Nothing = False Then item.ItemPaneClass = aspfilename
            item.Save()
            Return item

        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Collects every active child whose SubType matches typeName, ignoring case. If none match and
    ''' createIfNeeded is set, one is created and saved, with no class link.
    ''' </summary>
    Public Shared Function GetSubItems(ByVal parentItem As IPortalItem, ByVal typeName As String, _
                                       Optional ByVal createIfNeeded As Boolean = False) As ICollection
        Dim item As IPortalItem

        Dim alist As New ArrayList()

        For Each item In parentItem.Children(PortalItemState.Active)
            If String.Compare(GetSubType(item), typeName, True) = 0 Then
                alist.Add(item)
            End If
        Next

        If createIfNeeded And alist.Count = 0 Then
            item = CreateSubItem(parentItem, typeName)
            item.Save()
            alist.Add(item)
        End If

        Return alist

    End Function

    ''' <summary>
    ''' Appends a portalitem element holding the item's fields as attributes and one setting element
    ''' per key, then its children when recursive. With inheritedSettings False, only the item's own
    ''' settings are written and only children worth saving are exported. Unchanged placeholders are
    ''' left out because ConnectInheritance re-creates them after import.
    ''' </summary>
    Public Shared Sub ExportToXML(ByVal item As IPortalItem, ByVal xmlParentNode As XmlNode, ByVal recursive As Boolean, Optional ByVal inheritedSettings As Boolean = True)

        Dim doc As XmlDocument = xmlParentNode.OwnerDocument
        Dim xml As XmlElement
        Dim culture As System.Globalization.CultureInfo
        Dim key As String
        Dim value As Object
        Dim element As XmlElement


        xml = doc.CreateElement("portalitem")
        If item.InheritsFromName <> "" Then xml.SetAttribute("inherits", item.InheritsFromName)
        xml.SetAttribute("name", item.ItemName)
        xml.SetAttribute("order", CStr(item.ItemOrder))
        xml.SetAttribute("state", item.ItemState.ToString)
        ' Empty values are left out as attributes, and ImportFromXML then leaves the item's
        ' defaults for them.
        If item(0) <> "" Then xml.SetAttribute("role_access", item(0))
        If item(1) <> "" Then xml.SetAttribute("role_edit", item(1))
        If item(2) <> "" Then xml.SetAttribute("role_admin", item(2))

        If item.ItemPaneClass <> "" Then xml.SetAttribute("ASPFilename", item.ItemPaneClass)
        Dim settingname As String = Nothing
        Dim cultureName As String = Nothing
        For Each key In item.ItemSettings(inheritedSettings)
            settingname = Nothing
            ' SplitSettingCulture leaves the culture untouched for a key without a separator, so
            ' resetting it here keeps a plain key from getting the previous key's culture
            ' attribute.
            cultureName = Nothing
            culture = CultureDontCare
            SplitSettingCulture(key, settingname, cultureName)

            Dim isRoleSetting As Boolean = False
            Select Case settingname
                ' Settings named PI_Role_0, PI_Role_1 and PI_Role_2 are never written as setting
                ' elements.
                Case "PI_Role_0", "PI_Role_1", "PI_Role_2"
                    isRoleSetting = True
            End Select
            If Not isRoleSetting Then
                value = Nothing
                If item.ItemSettings.FindSetting(key, value, inheritedSettings, culture) Then
                    element = doc.CreateElement("setting")
                    element.SetAttribute("name", settingname)
                    If cultureName IsNot Nothing Then
                        element.SetAttribute("culture", cultureName)
                    End If
                    PortalHelper.SerializeToXMLElement(value, element, False)
                    xml.AppendChild(element)
                End If
            End If
        Next
        ' Children are appended into this element, so the XML nests the same way as the item tree.
        xmlParentNode.AppendChild(xml)

        If recursive Then
            Dim subitem As IPortalItem
            For Each subitem In item.Children(PortalItemState.All)
                If inheritedSettings OrElse PortalItemHelper.IsItemWorthSaving(subitem) Then
                    ExportToXML(subitem, xml, True, inheritedSettings)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Splits at the first separator, which must not be at position 0. "Title:en-US" gives setting
    ''' "Title" and culture "en-US", and returns True. "Title" or ":x" sets setting to the whole
    ''' key, leaves culture as the caller set it, and returns False.
    ''' </summary>
    Public Shared Function SplitSettingCulture(ByVal settingAndCulture As String, ByRef setting As String, ByRef culture As String) As Boolean
        Dim key As String = settingAndCulture
        Dim k = key.IndexOf(CultureSeparator)
        If k > 0 Then
            culture = key.Substring(k + CultureSeparator.Length)
            setting = key.Substring(0, k)
            Return True
        End If
        setting = settingAndCulture
        Return False
    End Function

    ''' <summary>
    ''' Wraps the export in a root element. ImportFromXMLText expects this shape and reads the first
    ''' child of the document's first node.
    ''' </summary>
    Public Shared Function ExportToXMLText(ByVal item As IPortalItem, ByVal recursive As Boolean, Optional ByVal inheritedSettings As Boolean = True) As String
        Dim xmlDoc As New XmlDocument
        Dim xml As XmlElement
        xml = xmlDoc.CreateElement("root")
        xmlDoc.AppendChild(xml)

        ExportToXML(item, xml, recursive, inheritedSettings)

        Return xmlDoc.InnerXml
    End Function

    ''' <summary>
    ''' Creates the item in rep, copies whichever attributes are present, and adds each setting that
    ''' CheckSetting accepts. Culture-specific settings are re-keyed as name:culture. Children are
    ''' imported into the same repository and attached. Inheritance is left unconnected here so the
    ''' whole tree exists first.
    ''' </summary>
    Public Shared Function ImportFromXML(ByVal rep As IPortalItemRepository, ByVal classesrep As IPortalItemRepository, ByVal xmlItemNode As XmlElement, ByVal recursive As Boolean, ByVal connect As Inheritance) As IPortalItem

        Dim xmlDoc As XmlDocument = xmlItemNode.OwnerDocument
        Dim item As IPortalItem = rep.CreateItem(xmlItemNode.GetAttribute("name"))
        Dim xml As XmlElement
        Dim name As String
        Dim value As Object
        Dim culture As String
        Dim xmlSettings As XmlNodeList
        Dim subitem As IPortalItem
        Dim xmlSubitemNode As XmlElement

        If xmlItemNode.HasAttribute("inherits") Then
            item.InheritsFromName = xmlItemNode.GetAttribute("inherits")
        End If

        If xmlItemNode.HasAttribute("state") Then
            ' Enum.Parse throws when the state text is not a PortalItemState member name.
            item.ItemState = CType([Enum].Parse(GetType(PortalItemState), xmlItemNode.GetAttribute("state")), PortalItemState)
        End If

        If xmlItemNode.HasAttribute("order") Then
            item.ItemOrder = PortalHelper.SafeCInt(xmlItemNode.GetAttribute("order"), 0)
        End If

        If xmlItemNode.HasAttribute("role_access") Then
            item(0) = xmlItemNode.GetAttribute("role_access")
        End If

        If xmlItemNode.HasAttribute("role_edit") Then
            item(1) = xmlItemNode.GetAttribute("role_edit")
        End If

        If xmlItemNode.HasAttribute("role_admin") Then
            item(2) = xmlItemNode.GetAttribute("role_admin")
        End If

        If xmlItemNode.HasAttribute("ASPFilename") Then
            item.ItemPaneClass = xmlItemNode.GetAttribute("ASPFilename")
        End If

        xmlSettings = xmlItemNode.SelectNodes("setting")
        For Each xml In xmlSettings
            name = xml.GetAttribute("name")
            value = PortalHelper.DeserializeFromXmlElement(xml, False)
            ' Settings that CheckSetting rejects are dropped silently.
            If item.ItemSettings.CheckSetting(name, value) Then
                If xml.HasAttribute("culture") Then
                    culture = xml.GetAttribute("culture")
                    item.ItemSettings.SetSetting(name & CultureSeparator & culture, value, System.Globalization.CultureInfo.InvariantCulture)
                Else
                    item.ItemSettings.SetSetting(name, value, System.Globalization.CultureInfo.InvariantCulture)
                End If
            End If
        Next

        If recursive Then

            xmlSettings = xmlItemNode.SelectNodes("portalitem")

            For Each xmlSubitemNode In xmlSettings
                subitem = PortalItemHelper.ImportFromXML(rep, classesrep, xmlSubitemNode, True, connect)
                item.AttachChild(subitem)
            Next

        End If

        ' Cleared after all fields are set, so the imported item is flagged as neither new nor
        ' changed.
        item.IsNew = False
        item.IsChanged = False
        Return item
    End Function

    Public Shared Function ImportFromXMLText(ByVal rep As IPortalItemRepository, ByVal classesrep As IPortalItemRepository, ByVal xmltext As String, ByVal recursive As Boolean, ByVal connect As Inheritance) As IPortalItem
        Dim xmlDoc As New XmlDocument
        ' With no resolver, external DTDs and entities in the text are not fetched.
        xmlDoc.XmlResolver = Nothing

        xmlDoc.InnerXml = xmltext

        ' Takes the first child of the document's first node, matching the root wrapper that
        ' ExportToXMLText writes.
        Dim item = ImportFromXML(rep, classesrep, xmlDoc.FirstChild.FirstChild, recursive, connect)
        ' Inheritance is connected once from the imported root after the whole tree is built.
        If item IsNot Nothing Then ConnectInheritance(item, connect)
        Return item

    End Function

    ''' <summary>
    ''' List entry for ChooseRecommendedClasses. The sort order is by Level, so Available (0) comes
    ''' before Suggested (1), then by ItemOrder, then Title, then FullName.
    ''' </summary>
    Public Class ClassRecommendation
        Implements IComparable

        Enum Levels
            Available
            Suggested
        End Enum
        Public Level As Levels = Levels.Available
        Public ClassItem As IPortalItem
        Public Source As IPortalItemRepository
        Public FullName As String

        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            If TypeOf obj Is ClassRecommendation Then
                Dim ref As ClassRecommendation = obj
                Dim cmp As Integer
                cmp = Level.CompareTo(ref.Level)
                If cmp <> 0 Then Return cmp
                cmp = ClassItem.ItemOrder.CompareTo(ref.ClassItem.ItemOrder)
                If cmp <> 0 Then Return cmp
                cmp = ClassItem.Title.CompareTo(ref.ClassItem.Title)
                If cmp <> 0 Then Return cmp
                Return FullName.CompareTo(ref.FullName)
            Else
                ' Any other object is compared by its ToString text against FullName.
                Return FullName.CompareTo(obj.ToString())
            End If
        End Function
    End Class

    ''' <summary>
    ''' Lists inheritable, non-internal items from every related repository except "Self". Each is
    ''' marked Suggested when one of its comma-separated SuggestedParentTypes equals the inheritance
    ''' name of the child's parent or of any item in the parent's base chain. Example: the parent
    ''' "Home" inherits "Classes.Page", so a class suggesting "Classes.Page, Other" is Suggested.
    ''' Unsuggested classes are listed as Available unless HideIfNotSuggested is set.
    ''' </summary>
    Public Shared Function ChooseRecommendedClasses(ByVal childItem As IPortalItem) As IList
        Dim returnlist As New ArrayList

        Dim inhlist As ArrayList
        Dim inhSourceObject As Object
        Dim inhName As String
        Dim inhItem As IPortalItem
        Dim item As IPortalItem
        Dim reportItem As Boolean
        Dim suggestedTypes As String
        Dim suggestedType As String
        Dim types As String()
        Dim parentName As String
        Dim recommendation As ClassRecommendation

        Dim relatedreps = childItem.Repository.RelatedRepositories
        inhlist = New ArrayList
        Dim entry As DictionaryEntry
        If childItem.ItemParent IsNot Nothing Then
            inhItem = childItem.ItemParent
            Do Until inhItem Is Nothing
                ' Names are computed relative to childItem, so the parent's own name appears bare
                ' (via "Self") and bases elsewhere appear with their repository prefix.
                inhlist.Add(PortalItemHelper.InheritanceName(inhItem, childItem))
                inhItem = inhItem.InheritsFrom
            Loop
        End If

        For Each entry In relatedreps
            If entry.Key <> "Self" Then
                ' Enumerating a repository may yield items or DictionaryEntry pairs; both are
                ' accepted, and anything else is ignored.
                For Each inhSourceObject In CType(entry.Value, IPortalItemRepository)

                    inhItem = Nothing
                    If TypeOf inhSourceObject Is IPortalItem Then
                        inhItem = CType(inhSourceObject, IPortalItem)
                    ElseIf TypeOf inhSourceObject Is DictionaryEntry Then
                        Dim inhdic = CType(inhSourceObject, DictionaryEntry)
                        inhItem = CType(inhdic.Value, IPortalItem)
                    End If

                    If inhItem IsNot Nothing Then
                        If inhItem.ItemSettings.GetBooleanSetting("Inheritable", False) AndAlso _
                        Not (inhItem.ItemSettings.GetBooleanSetting("Internal", False)) Then
                            reportItem = False
                            suggestedTypes = inhItem.Value("SuggestedParentTypes")
                            If suggestedTypes <> "" Then

                                types = suggestedTypes.Split(CChar(","))
                                For Each suggestedType In types
                                    For Each parentName In inhlist
                                        ' Entries are trimmed, so "A, B" matches both "A" and "B".
                                        If suggestedType.Trim() = parentName Then
                                            reportItem = True
                                            Exit For
                                        End If
                                    Next
                                    If reportItem Then Exit For
                                Next
                            End If

                            If reportItem OrElse Not (inhItem.ItemSettings.GetBooleanSetting("HideIfNotSuggested", False)) Then
                                recommendation = New PortalItemHelper.ClassRecommendation
                                recommendation.ClassItem = inhItem
                                recommendation.Source = CType(entry.Value, IPortalItemRepository)
                                ' FullName uses the relation key as prefix, the same form FindItem
                                ' resolves.
                                recommendation.FullName = entry.Key & "." & inhItem.ItemName
                                If reportItem Then
                                    recommendation.Level = PortalItemHelper.ClassRecommendation.Levels.Suggested
                                Else
                                    recommendation.Level = PortalItemHelper.ClassRecommendation.Levels.Available
                                End If
                                returnlist.Add(recommendation)
                            End If
                        End If
                    End If
                Next
            End If
        Next
        returnlist.Sort()
        Return returnlist
    End Function

    Enum CopyMode
        [Copy]
        [Cut]
    End Enum

    ''' <summary>
    ''' Result of PasteFromClipboard: NothingToPaste when no source site is stored, CopyOnly for
    ''' copies, ChildrenCut when every cut item lay under the target, and OthersCut when any cut
    ''' item came from elsewhere.
    ''' </summary>
    Enum PasteAffected
        [NothingToPaste]
        [CopyOnly]
        [ChildrenCut]
        [OthersCut]
    End Enum

    ''' <summary>
    ''' Lists item IDs from context.Item upward, comma-separated, stopping after the site item or at
    ''' the root. The DataItem ID is appended after ";". Example: item 42 under 7 under site item 1,
    ''' with data item 99, gives "42,7,1;99".
    ''' </summary>
    Public Shared Function BuildPathToItem(ByVal context As PortalData.DataContext) As String

        Dim sb As New StringBuilder

        Dim item = context.Item
        Do Until item Is Nothing
            If sb.Length > 0 Then sb.Append(",")
            sb.Append(item.ItemID.ToString())
            If item Is context.Site.SiteItem Then Exit Do
            item = item.ItemParent
        Loop

        If context.DataItem IsNot Nothing Then
            sb.Append(";")
            sb.Append(context.DataItem.ItemID.ToString())
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Overwrites the three clipboard selectors with this item's name, its site's qualified name
    ''' and the mode.
    ''' </summary>
    Public Shared Sub CopyToClipboard(ByVal context As PortalData.DataContext, Optional ByVal copymode As CopyMode = PortalItemHelper.CopyMode.Copy)

        context.SessionContext.Selectors("$AdminCopyNames").Value(Nothing) = context.Item.ItemName
        context.SessionContext.Selectors("$AdminCopySite").Value(Nothing) = context.Item.Repository.SiteInfo.QualifiedName(Nothing)
        context.SessionContext.Selectors("$AdminCopyMode").Value(Nothing) = copymode
    End Sub

    ''' <summary>
    ''' Stores the comma-joined names of the active children. With no children the stored name list
    ''' is empty, which both paste methods treat as nothing to paste.
    ''' </summary>
    Public Shared Sub CopyAllToClipboard(ByVal context As PortalData.DataContext, Optional ByVal copymode As CopyMode = PortalItemHelper.CopyMode.Copy)
        Dim children = context.Item.Children(PortalItemState.Active)
        Dim sb As New StringBuilder
        Dim item As IPortalItem
        For Each item In children
            If sb.Length > 0 Then sb.Append(","c)
            sb.Append(item.ItemName)
        Next

        context.SessionContext.Selectors("$AdminCopyNames").Value(Nothing) = sb.ToString()
        context.SessionContext.Selectors("$AdminCopySite").Value(Nothing) = context.Item.Repository.SiteInfo.QualifiedName(Nothing)
        context.SessionContext.Selectors("$AdminCopyMode").Value(Nothing) = copymode

    End Sub

    ''' <summary>
    ''' Copy mode is valid as soon as any names are stored, without checking that the items still
    ''' exist. Cut mode needs at least one named item to exist in the source site. None of those
    ''' items may be context.Item or one of its ancestors, because moving an item into itself or
    ''' below itself would create a cycle.
    ''' </summary>
    Public Shared Function IsPasteValid(ByVal context As PortalData.DataContext) As Boolean
        Dim sourcesitename As String = CStr(context.SessionContext.Selectors("$AdminCopySite").Value(Nothing))

        If sourcesitename Is Nothing Then Return False

        Dim sourceitemnames As String = context.SessionContext.Selectors("$AdminCopyNames").Value(Nothing).ToString()
        Dim mode As CopyMode = CType(context.SessionContext.Selectors("$AdminCopyMode").Value(Nothing), CopyMode)
        Dim success = False

        If sourceitemnames.Length > 0 Then
            If mode = CopyMode.Copy Then
                success = True
            Else
                Dim itemnames() As String = sourceitemnames.Split(CChar(","))
                Dim sitestate As New PortalSites.SiteState(context.Site)
                Dim siteinfo As PortalSites.SiteInfo = PortalSites.Sites(sourcesitename)

                If siteinfo IsNot Nothing Then
                    Dim rep As IPortalItemRepository = siteinfo(sitestate, False)
                    Dim itemname As String
                    Dim item As IPortalItem
                    Dim sourceitems As New List(Of IPortalItem)

                    If rep IsNot Nothing Then
                        For Each itemname In itemnames
                            item = rep(itemname)
                            If item IsNot Nothing Then
                                sourceitems.Add(item)
                            End If
                        Next
                    End If

                    If sourceitems.Count > 0 Then

                        success = True

                        ' Check circular dependancy of moved nodes
                        Dim subitem As IPortalItem
                        Dim citem2 As IPortalItem
                        subitem = context.Item()
                        Do Until subitem Is Nothing
                            For Each citem2 In sourceitems
                                ' Exit Do leaves both the inner For and the outer Do at once.
                                If citem2 Is subitem Then success = False : Exit Do
                            Next
                            subitem = subitem.ItemParent
                        Loop
                    End If

                End If
            End If

        End If
        Return success

    End Function

    ''' <summary>
    ''' Copies the clipboard items, with children and connected inheritance, under context.Item,
    ''' then saves that whole subtree in one batch. In cut mode the originals are then detached from
    ''' their repository. Only the top-level copies receive newsubtype.
    ''' </summary>
    Public Shared Function PasteFromClipboard(ByVal context As PortalData.DataContext, Optional ByVal newsubtype As String = Nothing) As PasteAffected
        Dim pasteAffects As PasteAffected = PasteAffected.CopyOnly
        Dim sourcesitename As String = CStr(context.SessionContext.Selectors("$AdminCopySite").Value(Nothing))

        If sourcesitename Is Nothing Then Return PasteAffected.NothingToPaste

        Dim sourceitemnames As String = context.SessionContext.Selectors("$AdminCopyNames").Value(Nothing).ToString()
        Dim mode As CopyMode = CType(context.SessionContext.Selectors("$AdminCopyMode").Value(Nothing), CopyMode)

        If sourceitemnames.Length > 0 Then
            Dim itemnames() As String = sourceitemnames.Split(CChar(","))
            Dim sitestate As New PortalSites.SiteState(context.Site)
            Dim siteinfo As PortalSites.SiteInfo = PortalSites.Sites(sourcesitename)

            If siteinfo IsNot Nothing Then
                Dim rep As IPortalItemRepository = siteinfo(sitestate, False)
                If rep IsNot Nothing Then
                    Dim itemname As String
                    Dim item As IPortalItem
                    Dim sourceitems As New ArrayList

                    For Each itemname In itemnames
                        item = rep(itemname)
                        If item IsNot Nothing Then
                            ' Cutting an item that is already a direct child of the target would
                            ' only duplicate it in place, so such items are skipped.
                            If mode <> CopyMode.Cut OrElse item.ItemParent IsNot context.Item Then
                                sourceitems.Add(item)
                            End If
                        End If
                    Next

                    If sourceitems.Count > 0 Then
                        Dim newitems = ImportCopyWithChildren(context.Item, sourceitems, False, Inheritance.ConnectAll)

                        If newsubtype IsNot Nothing Then
                            Dim item2 As IPortalItem
                            For Each item2 In newitems
                                SetSubType(item2, newsubtype)
                            Next
                        End If

                        ' The save covers the entire subtree of context.Item, including children
                        ' that were there before the paste.
                        PortalItemHelper.SaveRecursive(context.Item)

                        If mode = CopyMode.Cut Then
                            ' Delete items from source repository
                            Dim item2 As IPortalItem

                            pasteAffects = PasteAffected.ChildrenCut
                            For Each item In sourceitems
                                ' Get if the parent of the item is "under" the context
                                item2 = item
                                ' Walks up from the source item. Reaching Nothing means
                                ' context.Item is not an ancestor, so the cut came from outside
                                ' and the result becomes OthersCut.
                                Do Until item2 Is Nothing
                                    If context.Item Is item2 Then Exit Do
                                    item2 = item2.ItemParent
                                Loop

                                If item2 Is Nothing Then
                                    pasteAffects = PasteAffected.OthersCut
                                End If

                                ' Get if the parent of the context is "under" the item
                                item2 = context.Item
                                ' Walks up from the target. A source item found there is an
                                ' ancestor of the target and is not detached.
                                Do Until item2 Is Nothing
                                    If item Is item2 Then Exit Do
                                    item2 = item2.ItemParent
                                Loop

                                If item2 Is Nothing Then
                                    item.Repository.DetachItem(item)
                                    item.Change()
                                End If
                            Next
                        End If
                    End If

                End If

            End If

        End If
        Return pasteAffects

    End Function

End Class
