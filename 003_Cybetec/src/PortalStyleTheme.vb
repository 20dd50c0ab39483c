' Holds theme and style definitions that are read from and written to XML through XmlSerializer
' attributes. A theme's style map is kept as entries keyed by pane type plus an optional flavour.
' The entries are sorted, merged with the entries of included themes and cached, and then searched
' by binary search. PortalStyle.ResolvedStyleSheet finds a stylesheet definition by name through a
' theme, then that theme's includes, then a PortalStyles collection. ThemeInclude.Theme is not
' serialized, so it must be assigned after loading before includes take part in either lookup.
Imports ShellTools, Cybetec.Eventing, System.Xml.Serialization


Public Class PortalStyleTheme
  Implements INameable

  Public Shared AppearanceStyleTheme As New FieldDescriptor(FieldGroups.AppearanceTheme, "Theme", 100)


  Private m_name As String
  Private m_title As String
  Private m_private As Boolean = False

  Public Property Name() As String Implements INameable.Name
    Get
      Return m_name
    End Get
    Set(ByVal Value As String)
      m_name = Value
    End Set
  End Property

  <XmlAttribute("Title")> Public Property Title() As String
    Get
      Return m_title
    End Get
    Set(ByVal value As String)
      m_title = value
    End Set
  End Property

  <XmlAttribute("Private")> Public Property [Private]() As Boolean
    Get
      Return m_private
    End Get
    Set(ByVal value As Boolean)
      m_private = value
    End Set
  End Property

  <XmlArray("StyleMap"), XmlArrayItem(GetType(StyleMapEntry), ElementName:="Entry")> _
  Public StyleMap As New StyleMapCollection()

  ''' <summary>
  ''' Starts as an empty array, so loops over includes do nothing until includes are deserialized or
  ''' assigned.
  ''' </summary>
  <XmlElement(ElementName:="Include")> Public Includes() As ThemeInclude = New ThemeInclude() {}

  <XmlArray(ElementName:="StyleSheetDefs", IsNullable:=True), XmlArrayItem(ElementName:="StyleSheetDef")> _
  Public StyleSheetDefs() As PortalStyle.StyleSheetDef = New PortalStyle.StyleSheetDef() {}

  Public Class StyleMapCollection
    Inherits CollectionBase

    ''' <summary>
    ''' Nothing marks the cache as stale; SortedItems rebuilds it on the next read.
    ''' </summary>
    Dim m_sortedlist() As StyleMapEntry = Nothing

    Sub Add(ByVal value As StyleMapEntry)
      List.Add(value)
      m_sortedlist = Nothing
    End Sub

    Default Public Property Item(ByVal index As Integer) As StyleMapEntry
      Get
        Return CType(List.Item(index), StyleMapEntry)
      End Get
      Set(ByVal Value As StyleMapEntry)
        List.Item(index) = Value
        m_sortedlist = Nothing
      End Set
    End Property

    ''' <summary>
    ''' Builds this theme's entries sorted by the Comparer, then merges in the sorted entries of
    ''' each included theme, which in turn merge their own includes. The result is cached, and
    ''' Add and the integer indexer clear the cache.
    ''' </summary>
    Protected Friend ReadOnly Property SortedItems(ByVal theme As PortalStyleTheme) As StyleMapEntry()
      Get
        If m_sortedlist Is Nothing Then
          Dim comparer As New StyleMapEntry.Comparer
          ' When the list is empty, an upper bound of -1 gives a zero-length array, so sorting and
          ' searching still work and simply find nothing.
          ReDim m_sortedlist(List.Count - 1)
          List.CopyTo(m_sortedlist, 0)
          Array.Sort(m_sortedlist, comparer)

          If Not theme.Includes Is Nothing Then
            For Each include As ThemeInclude In theme.Includes
              Dim t As PortalStyleTheme = include.Theme
              If Not t Is Nothing Then
                ' Each included theme supplies its own merged list, so nested includes are pulled
                ' in recursively. The same comparer keeps the combined array ordered for the
                ' binary searches in Item.
                m_sortedlist = CType(PortalHelper.MergeSortedList(m_sortedlist, GetType(StyleMapEntry), t.StyleMap.SortedItems(t), comparer), StyleMapEntry())
              End If
            Next
          End If
        End If
        Return m_sortedlist
      End Get
    End Property

    Default Public ReadOnly Property Item(ByVal theme As PortalStyleTheme, ByVal paneType As String, Optional ByVal paneFlavour As String = Nothing) As StyleMapEntry
      Get
            ' VB string equality treats Nothing as "", so a null pane type also returns Nothing.
            If paneType = "" Then Return Nothing

            ' The search must use the same comparer as the sort, or BinarySearch results are
            ' undefined.
            Dim comparer As New StyleMapEntry.Comparer

        Dim index As Int32
            Dim searchitem As StyleMapEntry
            Dim sortedList As StyleMapEntry() = Me.SortedItems(theme)
        searchitem = New StyleMapEntry
        searchitem.Name = paneType
        searchitem.Flavour = paneFlavour

            ' A flavoured lookup first tries the exact name and flavour pair.
            If paneFlavour <> "" Then

                index = Array.BinarySearch(sortedList, searchitem, comparer)
                If index >= 0 Then Return sortedList(index)
            End If

            ' This is the fallback to the plain entry. For example, asking for "Box" with flavour
            ' "Red" when only "Box" and "Box:Dark" exist finds no exact match and returns the
            ' flavourless "Box" entry.
            searchitem.Flavour = Nothing
            index = Array.BinarySearch(sortedList, searchitem, comparer)
                ' If duplicates of a key exist, BinarySearch may return any one of them.
                If index >= 0 Then Return sortedList(index)


        Return Nothing
      End Get
    End Property
  End Class

  Public Class StyleMapEntry
    Implements INameable

    ''' <summary>
    ''' This is serialized as the PaneType attribute and exposed as Name, which the comparer and
    ''' lookups use as the primary key.
    ''' </summary>
    <XmlAttribute("PaneType")> Public m_paneType As String
    <XmlAttribute("Flavour")> Public Flavour As String

    Public Property Name() As String Implements INameable.Name
      Get
        Return m_paneType
      End Get
      Set(ByVal Value As String)
        m_paneType = Value
      End Set
    End Property

    Public Class StyleRef
      <XmlAttribute("Component")> Public ThemeComponent As PortalStyleThemeComponent
      <XmlAttribute("ClassName")> Public ClassName As String
      <XmlArray(ElementName:="ParameterValues", IsNullable:=True), XmlArrayItem(ElementName:="ParameterValue")> _
      Public ParameterValues As PortalStyle.PortalStyleParameter.Value() = Nothing

    End Class
    <XmlArrayItem(ElementName:="Style"), XmlArray(ElementName:="Styles", IsNullable:=True)> _
    Public StyleReferences() As StyleRef = New StyleRef() {}

    ''' <summary>
    ''' Does a linear scan and returns the first reference for the given component, or Nothing when
    ''' there is none.
    ''' </summary>
    Default Public ReadOnly Property StyleName(ByVal [component] As PortalStyleThemeComponent) As StyleRef
      Get
        For Each s As StyleRef In StyleReferences
          If s.ThemeComponent = [component] Then Return s
        Next
        Return Nothing
      End Get
    End Property

    Overrides Function ToString() As String
      ' Produces "Box:Dark" for a flavoured entry and "Box" otherwise.
      If Flavour <> "" Then
        Return Name & ":" & Flavour
      Else
        Return Name
      End If
    End Function


    Public Class Comparer
      Implements System.Collections.IComparer

      ''' <summary>
      ''' Orders entries by name, then by flavour. For the same name, a null or empty flavour sorts
      ''' before any real flavour, and null and empty count as equal. So "Box", "Box:Dark" and
      ''' "Box:Light" sort in that order, with the plain entry first.
      ''' </summary>
      Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim first As StyleMapEntry = CType(x, StyleMapEntry)
        Dim second As StyleMapEntry = CType(y, StyleMapEntry)
        Dim result As Integer = String.Compare(first.Name, second.Name)
        If result = 0 Then
          If first.Flavour Is Nothing OrElse first.Flavour.Length = 0 Then
            If second.Flavour Is Nothing OrElse second.Flavour.Length = 0 Then
              result = 0
            Else
              result = -1
            End If
          ElseIf second.Flavour Is Nothing OrElse second.Flavour.Length = 0 Then
            result = 1
          Else
            result = String.Compare(first.Flavour, second.Flavour)
          End If

        End If

        Return result
      End Function
    End Class
  End Class

  Public Class ThemeInclude


    Private m_themename As String
    <XmlAttribute()> Public Property ThemeName() As String
      Get
        Return m_themename
      End Get
      Set(ByVal value As String)
        m_themename = value
      End Set
    End Property


    ''' <summary>
    ''' This is excluded from XML and starts as Nothing. Lookups skip includes whose Theme has not
    ''' been assigned, and matching by ThemeName happens elsewhere.
    ''' </summary>
    <XmlIgnore()> Public Theme As PortalStyleTheme = Nothing
  End Class

  ''' <summary>
  ''' Searches only this theme's own definitions, not included themes. It returns the first one
  ''' whose name matches, or Nothing.
  ''' </summary>
  Default Public ReadOnly Property StyleSheetDef(ByVal defname As String) As PortalStyle.StyleSheetDef
    Get
      For Each def As PortalStyle.StyleSheetDef In StyleSheetDefs
        If def.Name = defname Then Return def
      Next
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Offers each pane type that has a flavourless entry, taken from the merged sorted list, so
  ''' included themes contribute and the choices come out in comparer order. The "(Not Set)" choice
  ''' stores an empty string.
  ''' </summary>
  Public Function CreatePaneTypeChoice(ByVal item As IPortalItem, ByVal fieldname As String, ByVal description As FieldDescriptor) As PortalFieldBase
    Dim fieldChoice As PortalFieldChoice = New PortalFieldChoice(item, fieldname, description, False, True)
    fieldChoice.AddItem("(Not Set)", "", False)
    For Each styleentry As StyleMapEntry In StyleMap.SortedItems(Me)
      If styleentry.Flavour Is Nothing OrElse styleentry.Flavour = "" Then
        fieldChoice.AddItem(styleentry.Name, styleentry.Name, False)
      End If
    Next
    Return fieldChoice
  End Function

  Public Function CreatePaneTypeFlavourChoice(ByVal item As IPortalItem, ByVal fieldname As String, ByVal paneTypeFieldname As String, ByVal description As FieldDescriptor) As PortalFieldBase
    Dim fieldChoice As PortalFieldChoice = New PortalFieldChoice(item, fieldname, description, False, False)
    fieldChoice.AddItem("(Not Set)", "", False)
    ' Only flavours of the pane type currently stored in the item's pane-type field are offered.
    ' If that field does not match any entry's name, the list holds just "(Not Set)".
    Dim pnType As String = item.Value(paneTypeFieldname)
    For Each styleentry As StyleMapEntry In StyleMap.SortedItems(Me)
      If styleentry.Name = pnType AndAlso styleentry.Flavour IsNot Nothing AndAlso styleentry.Flavour <> "" Then
        fieldChoice.AddItem(styleentry.Flavour, styleentry.Flavour, False)
      End If
    Next
    Return fieldChoice
  End Function

End Class

Public Class PortalStyle

  <XmlAttribute()> Public ClassName As String

  Public BasePath As String
  Public Title As String
  Public Description As String


  ''' <summary>
  ''' Starts as an empty definition, so ResolvedStyleSheet can read its HRef and Name without a null
  ''' check.
  ''' </summary>
  Public StyleSheet As New StyleSheetDef


  Public Class StyleSheetDef
    <XmlAttribute("Name")> Public Name As String = Nothing
    <XmlAttribute("HRef")> Public HRef As String = Nothing
    <XmlArray(ElementName:="Parameters", IsNullable:=True), XmlArrayItem(ElementName:="Parameter")> _
    Public Parameters() As PortalStyleParameter = Nothing
  End Class


  <XmlArray(ElementName:="Parameters", IsNullable:=True), XmlArrayItem(ElementName:="Parameter")> _
  Public Parameters() As PortalStyleParameter = Nothing

  Public Class PortalStyleParameter
    Enum Types
      Text
      Color
      Size
      File
    End Enum
    Protected m_type As Types = Types.Text
    <XmlAttribute()> Public Property Type() As Types
      Get
        Return m_type
      End Get
      Set(ByVal value As Types)
        m_type = value
      End Set
    End Property

    Protected m_name As String = Nothing
    <XmlAttribute()> Public Property Name() As String
      Get
        Return m_name
      End Get
      Set(ByVal value As String)
        m_name = value
      End Set
    End Property
    Protected m_title As String = Nothing
    <XmlAttribute()> Public Property Title() As String
      Get
        Return m_title
      End Get
      Set(ByVal value As String)
        m_title = value
      End Set
    End Property
    Protected m_defaultValue As String = String.Empty
    <XmlAttribute()> Public Property DefaultValue() As String
      Get
        Return m_defaultValue
      End Get
      Set(ByVal value As String)
        m_defaultValue = value
      End Set
    End Property

    ''' <summary>
    ''' Pairs a parameter name with a value. The value is serialized under the attribute name av,
    ''' and StyleRef.ParameterValues holds these.
    ''' </summary>
    Public Class Value
      Protected m_name As String = Nothing
      <XmlAttribute()> Public Property Name() As String
        Get
          Return m_name
        End Get
        Set(ByVal value As String)
          m_name = value
        End Set
      End Property
      Protected m_value As String = Nothing
      <XmlAttribute()> Public Property av() As String
        Get
          Return m_value
        End Get
        Set(ByVal value As String)
          m_value = value
        End Set
      End Property
    End Class
  End Class


  Public Visible As Boolean = True
  Public HeadAvailable As Boolean = True
  Public SubHeadAvailable As Boolean = False
  Public EdgeTrimCells As Boolean = False
  Public FootAvailable As Boolean = False
  Public AdminAvailable As Boolean = False
  Public EdgeWidth As Integer = 0
  Public EdgeHeight As Integer = 0
  Public [Private] As Boolean = False

  ''' <summary>
  ''' Defaults to Pane when the XML gives no Type attribute.
  ''' </summary>
  Private m_type As PortalStyleThemeComponent = PortalStyleThemeComponent.Pane
  <XmlAttribute> Public Property Type() As PortalStyleThemeComponent
    Get
      Return Me.m_type
    End Get
    Set(ByVal value As PortalStyleThemeComponent)
      Me.m_type = value
    End Set
  End Property

  Sub New()

  End Sub

  Sub New(ByVal classname As String)
    Me.ClassName = classname
  End Sub

  ''' <summary>
  ''' Uses a three-way rule. A non-empty HRef returns this style's own definition. A non-empty Name
  ''' is looked up in themes and then in styles. With neither set, the own definition is returned
  ''' unchanged.
  ''' </summary>
  Function ResolvedStyleSheet(ByVal styles As PortalStyles, ByVal theme As PortalStyleTheme) As StyleSheetDef

    If Not StyleSheet.HRef Is Nothing AndAlso StyleSheet.HRef <> "" Then Return StyleSheet

    If Not StyleSheet.Name Is Nothing AndAlso StyleSheet.Name <> "" Then
      Dim result As PortalStyle.StyleSheetDef = Nothing


            ' This stack gives a depth-first search. A theme's includes are pushed in order, so
            ' the last include is searched first. For example, T including A then B searches T,
            ' then B and B's includes, then A.
            Dim queue As New Stack(Of PortalStyleTheme)
            If Not theme Is Nothing Then
              queue.Push(theme)
            End If

            ' The search stops at the first theme whose own definitions contain the name.
            While queue.Count > 0 AndAlso result Is Nothing
                theme = queue.Pop()

                result = theme.StyleSheetDef(Me.StyleSheet.Name)
                If result Is Nothing AndAlso Not theme.Includes Is Nothing Then
                    For Each include As PortalStyleTheme.ThemeInclude In theme.Includes
                        If Not include.Theme Is Nothing Then
                            queue.Push(include.Theme)
                        End If
                    Next
                End If

            End While


            ' The PortalStyles collection is consulted only when no theme in the include tree
            ' defines the name. The result may still be Nothing.
            If result Is Nothing And Not styles Is Nothing Then
                result = styles.StyleSheetDef(StyleSheet.Name)

            End If

            Return result
    Else

      Return StyleSheet

    End If


  End Function
End Class
