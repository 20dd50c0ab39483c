' Splits the grid's items into groups by a scripted expression and renders one sub-pane per group
' inside a single table cell, instead of returning grid areas. BuildGridAreas calls
' SeparateIntoGroups to bucket the items, then gives each group a numeric ID. These IDs are kept
' in view state, so a key keeps the same ID across postbacks. Each group's sub-pane gets its own
' in-memory repository carrying the key, ID and item count. Header and footer panes get a
' repository holding the count of Collection. Setting PaneContext switches the group section to
' the per-group repository type.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Public Class PortalGroupView
  Inherits PortalGridView


#Region "Scriptable fields"
  'These are the fields which can be set by the script environment and hence 
  'are treated as PortalData.FieldDescriptors 

  Public Shared ViewDataGroupExpression As New FieldDescriptor(FieldGroups.ViewData, "Grouping Expression", 100)

#End Region

#Region "View State"

  ''' <summary>
  ''' Maps each group key to its group ID. It is saved with view state, so a key seen on an earlier
  ''' request reuses its ID, and its control ID, on postback.
  ''' </summary>
  Private m_keyMap As New Generic.Dictionary(Of Object, Integer)

  Protected Overrides Sub LoadViewState(savedState As Object)
    ' savedState must be the Pair built by SaveViewState: base state first, key map second. Keys
    ' stored here must be serializable by view state.
    Dim statePair As Pair = savedState
    MyBase.LoadViewState(statePair.First)
    m_keyMap = statePair.Second
  End Sub

  Protected Overrides Function SaveViewState() As Object
    Return New Pair(MyBase.SaveViewState, m_keyMap)
  End Function

#End Region

#Region "Properties"

  ReadOnly Property GroupItem() As IPortalItem
    Get
      Return PortalItemHelper.GetSubItem(PaneContext.Item, "Group", True, "Standard.PortalGridSection", Nothing)
    End Get
  End Property

  Public Overrides Property PaneContext() As PortalData.DataContext
    Get
      Return MyBase.PaneContext
    End Get
    Set(value As PortalData.DataContext)
      MyBase.PaneContext = value
      If value Is Nothing Then Return
      ' Clears the pane item's own provider, then points the group section at the per-group
      ' repository type. The section is saved only when the value differs, so repeated assignments
      ' don't write each time.
      value.Item.Value("DataProvider") = ""
      Dim groupSection As IPortalItem = GroupItem
      If groupSection.Value("DataProvider") <> "Cybetec.PortalItemRepGroup" Then
        groupSection.Value("DataProvider") = "Cybetec.PortalItemRepGroup"
        groupSection.Save()
      End If
    End Set
  End Property

#End Region

#Region "EventHandlers"
  Protected Sub OnSelectorChanged(ByVal sender As Object, ByVal scArgs As IPortalSelectable.SelectorChangedEventArgs)
    ' Rebinding rebuilds the groups from the newly selected data.
    MyBase.DataBind()
  End Sub
#End Region

#Region "Admin"

  ' Get the context menu
  Default Overloads Overrides ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As ArrayList
    Get
      ' Get any fields from base class
      Dim xAdminGroup As ArrayList = MyBase.GetAdminFieldList(context)
      ' The grouping expression choice is offered only for adminable items.
      If context.Item.IsAdminable Then
        PortalData.DataCollection.CreateScriptableChoice(xAdminGroup, context.Item, "GroupExpression", ViewDataGroupExpression, context, False, Nothing, False)
      End If
      Return xAdminGroup
    End Get
  End Property


#End Region

#Region "Grouping"

  ''' <summary>
  ''' Buckets items by the evaluated key, using object equality, so the integer 1 and the string "1"
  ''' form different groups. A null list returns an empty dictionary. With an empty expression every
  ''' item gets its own key: three items give keys 1, 2 and 3, each holding one item.
  ''' </summary>
  Protected Function SeparateIntoGroups(ByVal items As IList, ByVal groupExpression As String) As Generic.Dictionary(Of Object, Generic.List(Of IPortalItem))


    Dim groupList As New Generic.Dictionary(Of Object, Generic.List(Of IPortalItem))

    Dim groupIn As Integer = 1
    If items IsNot Nothing Then
      For Each item As IPortalItem In items
        Dim key As Object
        If groupExpression <> "" Then

          'Evaluate the group expression to find the key
          key = PortalScript.PortalScriptedValue.Eval(groupExpression, New PortalData.DataContext(PaneContext, PaneContext.Item, item, Me), Nothing, Nothing, Nothing)
        Else
          'No group expression, unique sorting keys
          key = groupIn
          groupIn += 1
        End If
        ' Dictionary keys cannot be Nothing, so a null evaluation result is filed under 0.
        If key Is Nothing Then key = 0
        'Add teh object to the dictionary object
        If groupList.ContainsKey(key) Then
          groupList(key).Add(item)
        Else
          Dim newGroupList As New Generic.List(Of IPortalItem)
          newGroupList.Add(item)
          groupList(key) = newGroupList

        End If
      Next
    End If
    Return groupList

  End Function

#End Region

#Region "Subtables"


  Protected Overrides ReadOnly Property BodySectionRowVisible As Object
    Get
      ' The body row is hidden because every group renders its own sub-pane.
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Adds one styled row and cell to destTable and places every group's pane in that cell. The
  ''' returned collection is empty, so the base class receives no grid areas.
  ''' </summary>
  Protected Overrides Function BuildGridAreas(ByVal items As System.Collections.IList, ByVal destTable As System.Web.UI.HtmlControls.HtmlTable, ByVal destTableRow As System.Web.UI.HtmlControls.HtmlTableRow) As GridArea.GridAreaCollection

    Dim item As IPortalItem = Me.GroupItem

    Dim styles As PortalStyles = PaneContext.Site.Styles
    'Create a table for each groupList
    Dim existingRow As New HtmlTableRow
    existingRow.EnableViewState = False
    destTable.Rows.Add(existingRow)

    Dim existingCell As New HtmlTableCell
    existingCell.EnableViewState = False
    existingRow.Cells.Add(existingCell)

    Dim style As PortalStyles.PortalStyleReference = Nothing
    If styles IsNot Nothing Then
      style = styles.ThemedStyle(item, PortalStyleThemeComponent.Surround, item, PaneContext, "PaneSurroundStyle", True)
    End If
    If style IsNot Nothing Then
      existingCell.Attributes.Add("class", style.CSSClass)


    End If

    Dim groupList As Dictionary(Of Object, Generic.List(Of IPortalItem)) = SeparateIntoGroups(items, PaneContext.Item.Value("GroupExpression"))

    'Determine next Group index
    Dim nextGroupID As Integer = 1
    ' The next ID is one past the highest stored ID. Stored {A:1, B:3} gives 4, so new keys get 4,
    ' then 5, and an existing ID is never reused.
    For Each k As Integer In m_keyMap.Values
      If nextGroupID <= k Then nextGroupID = k + 1
    Next

    Dim isFirst As Boolean = True
    For Each key As Object In groupList.Keys
      Dim curGroup As Generic.List(Of IPortalItem) = groupList(key)
      Dim groupID As Integer
      If m_keyMap.ContainsKey(key) Then
        groupID = m_keyMap(key)
      Else
        'This item hasn't appeared yet. Give it an ID and increment the index
        groupID = nextGroupID
        m_keyMap(key) = nextGroupID
        nextGroupID += 1
      End If

      'Build repository 
      Dim groupContext As New PortalData.DataContext(PaneContext, item, Me)
      ' A separate repository is built for each group from the same group section item. SetData
      ' runs only when the result is a PortalItemRepGroup, which the PaneContext setter arranges.
      Dim rep As IPortalItemRepository = PortalData.DataCollection.BuildRepositoryFromItem(item, groupContext, Nothing, Nothing, 0)
      If TypeOf (rep) Is PortalItemRepGroup Then
        DirectCast(rep, PortalItemRepGroup).SetData(key, groupID, curGroup.Count)
      End If

      'Build subtables
      Dim curTable As PortalPane = BuildAreaContainer(item, curGroup, rep, IIf(isFirst, Me.ShowMode, ISubLayoutPane.ShowModeTypes.SHOW_NORMAL))
      ' The control ID comes from the stable group ID: group 4 becomes "C4".
      curTable.ID = "C" & groupID.ToString

      existingCell.Controls.Add(curTable)
      isFirst = False
    Next

    Return New GridArea.GridAreaCollection

  End Function

  ''' <summary>
  ''' Header and footer sub-items are switched to the repository that carries the count of
  ''' Collection. They are saved only when the provider differs.
  ''' </summary>
  Protected Overrides Sub PrepareSubItem(ByVal item As IPortalItem)
    Select Case PortalItemHelper.GetSubType(item)
      Case "Header", "Footer"
        If item.Value("DataProvider") <> "Cybetec.PortalItemRepGroups" Then
          item.Value("DataProvider") = "Cybetec.PortalItemRepGroups"
          item.Save()
        End If
    End Select
  End Sub

  Protected Overrides Sub PrepareSubPane(ByVal item As IPortalItem, ByVal pane As System.Web.UI.Control)
    Select Case PortalItemHelper.GetSubType(item)
      Case "Header", "Footer"
        If TypeOf (pane) Is PortalLayoutPane Then
          Dim tableContext As New PortalData.DataContext(PaneContext, item, Me)
          Dim rep As IPortalItemRepository = PortalData.DataCollection.BuildRepositoryFromItem(item, tableContext, Nothing, Nothing, 0)
          If TypeOf (rep) Is PortalItemRepGroups Then
            Dim count As Integer = 0
            ' With no Collection the count passed on is 0.
            If Not Collection Is Nothing Then
              count = Collection.Count
            End If
            DirectCast(rep, PortalItemRepGroups).SetData(count)
          End If
          ' The layout pane gets the repository even when it isn't a PortalItemRepGroups and
          ' SetData was skipped.
          DirectCast(pane, PortalLayoutPane).DataCollection = rep
        End If
    End Select
  End Sub
  Protected Overrides Sub Item_Command(ByVal sender As Object, ByVal e As ICommandPane.CommandEventArgs)
    Dim handled As Boolean = True
    ' e.CommandName is matched against no cases, so handled stays True and every command passes to
    ' the base handler.
    Dim item As IPortalItem = e.Context.DataItem
    Select Case e.CommandName
    End Select
    If handled Then
      MyBase.Item_Command(sender, e)
    End If
  End Sub
#End Region

End Class

''' <summary>
''' In-memory repository holding exactly one item with Value, GroupID and Count settings.
''' BuildFromItem loads nothing and reports success, so the item's values come only from SetData.
''' </summary>
Public Class PortalItemRepGroup
  Inherits PortalItemRepositoryMemory


  Public Sub New()
    m_settingsList.AddRange(New String() {"Value", "GroupID", "Count"})
    Dim sub1 As New PortalItemSimple(Me)
    sub1(1) = "Everyone"
    sub1(0) = "Everyone"
    Collection.AttachChild(sub1)
    m_itemList.Add(sub1)
  End Sub

  Public Sub SetData(ByVal value As Object, ByVal groupID As Integer, ByVal count As Integer)
    ' Relies on the single item added by the constructor sitting at index 0.
    Dim sub1 As PortalItemSimple = Item(0)
    sub1("Value") = value
    sub1("GroupID") = groupID
    sub1("Count") = count
  End Sub

  Public Overrides Function BuildFromItem(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal options As IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean
    Return True
  End Function

End Class
''' <summary>
''' Same single-item repository as PortalItemRepGroup, but with only a Count setting, filled by
''' SetData.
''' </summary>
Public Class PortalItemRepGroups
  Inherits PortalItemRepositoryMemory


  Public Sub New()
    m_settingsList.AddRange(New String() {"Count"})
    Dim sub1 As New PortalItemSimple(Me)
    sub1(1) = "Everyone"
    sub1(0) = "Everyone"
    Collection.AttachChild(sub1)
    m_itemList.Add(sub1)
  End Sub

  Public Sub SetData(ByVal count As Integer)
    Dim sub1 As PortalItemSimple = Item(0)
    sub1("Count") = count
  End Sub

  Public Overrides Function BuildFromItem(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal options As IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean
    ' Loads nothing; Count comes only from SetData.
    Return True
  End Function

End Class
