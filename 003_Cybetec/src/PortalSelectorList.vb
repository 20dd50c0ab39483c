' Exposes a session's selectors as a portal item settings collection, so reading or writing
' settings goes through PortalSelector objects and their change events. The list is keyed by
' selector name and creates selectors on demand when indexed. It converts to and from a flat array
' of names followed by values. PortalSelectorListItem wraps such a list as the settings of an
' in-memory portal item that reports Everyone as its role.
Imports System.Web
Imports PortalData
Imports System.Globalization

Public Class PortalSelectorList
    Inherits PortalItemSettings


    Public m_selectors As New Hashtable
    Public ReadOnly Property SelectorsHashTable() As Hashtable
        Get
            Return m_selectors
        End Get
    End Property

    ''' <summary>
    ''' Seeds empty selectors from session keys starting with Sel_: "Sel_Region" becomes selector
    ''' Region with no value.
    ''' </summary>
    Public Sub New(ByVal httpcontext As HttpContext)
        For Each key As String In httpcontext.Session.Keys
            If Left(key, 4) = "Sel_" Then
                Dim name As String = Mid(key, 5)
                m_selectors.Item(name) = New PortalSelector(name, Nothing)
            End If
        Next
    End Sub

    Public Sub New(ByVal site As IPortalSite)

    End Sub

    ''' <summary>
    ''' Expects names in the first half of the array and values in the second: {"A","B",1,2} gives
    ''' A=1 and B=2. Existing selectors are discarded first, and the new ones are created without
    ''' raising events.
    ''' </summary>
    Public Sub DeSerialize(ByVal from As Object())
        m_selectors.Clear()
        Dim c As Integer
        With from
            c = from.Length / 2
            For i As Integer = 0 To c - 1
                m_selectors.Item(from(i)) = New PortalSelector(from(i), from(i + c))
            Next
        End With
    End Sub
    ''' <summary>
    ''' Keys and Values of one Hashtable enumerate in matching order, so value i pairs with name i.
    ''' For a table value, Value() with no member yields __id, so only the id of a stored item is
    ''' written. An empty list gives an empty array.
    ''' </summary>
    Public Function Serialize() As Object()
        Dim c As Integer = m_selectors.Count
        Dim ret(c * 2 - 1) As Object
        Dim i As Integer = 0
        Dim o As Object
        For Each o In Me.m_selectors.Keys
            ret(i) = o
            i += 1
        Next
        For Each o In Me.m_selectors.Values
            ret(i) = DirectCast(o, PortalSelector).Value()
            i += 1
        Next
        Return ret
    End Function


    ''' <summary>
    ''' Builds the same names-then-values layout from NameValue pairs.
    ''' </summary>
    Public Shared Function Serialize(ByVal selectors As NameValue()) As Object()
        Dim c As Integer = selectors.Length
        Dim ret(c * 2 - 1) As Object
        Dim i As Integer = 0
        For i = 0 To selectors.Length - 1
            ret(i) = selectors(i).Name
        Next
        For i = 0 To selectors.Length - 1
            ret(i + selectors.Length) = selectors(i).Value
        Next
        Return ret
    End Function

    Public Overrides Sub Clear()
        m_selectors.Clear()
    End Sub
    Public Overloads Function Contains(ByVal Name As String, ByVal context As DataContext) As Boolean
        Return Me.Contains(Name)
    End Function
    Public Overloads Function Contains(ByVal Name As String) As Boolean
        Return m_selectors.Contains(Name)
    End Function

    Default Public Overloads Property Item(ByVal Name As String, ByVal context As DataContext) As PortalSelector
        Get
            Return Me(Name)
        End Get
        Set(ByVal Value As PortalSelector)
            Me(Name) = Value
        End Set
    End Property
    ''' <summary>
    ''' Reading an unknown name creates and stores an empty selector, so afterwards Contains and
    ''' Items report it.
    ''' </summary>
    Default Public Overloads Property Item(ByVal Name As String) As PortalSelector
        Get
            Dim ret As PortalSelector = m_selectors(Name)
            If ret Is Nothing Then
                ret = New PortalSelector(Name, Nothing)
                m_selectors(Name) = ret
            End If
            Return ret
        End Get
        Set(ByVal Value As PortalSelector)
            m_selectors(Name) = Value
        End Set
    End Property

    ''' <summary>
    ''' Creates the selector if it is missing and returns False when its value is Nothing. Inherited
    ''' and culture are ignored.
    ''' </summary>
    Public Overrides Function FindSetting(ByVal Name As String, ByRef Value As Object, Optional ByVal Inherited As Boolean = True, Optional ByVal culture As System.Globalization.CultureInfo = Nothing) As Boolean
        Value = Me(Name).Value()
        Return (Value IsNot Nothing)
    End Function

    ''' <summary>
    ''' Goes through the selector's Value setter, so change events fire. Always returns True.
    ''' </summary>
    Public Overrides Function SetSetting(ByVal Name As String, ByVal Value As Object, Optional ByVal culture As System.Globalization.CultureInfo = Nothing) As Boolean
        Me(Name).Value() = Value
        Return True
    End Function
    Public Overrides Sub RemoveSetting(ByVal Name As String, Optional ByVal culture As CultureInfo = Nothing)
        m_selectors.Remove(Name)
    End Sub
    Public Overrides ReadOnly Property Items(Optional ByVal Inherited As Boolean = True) As System.Collections.ICollection
        Get
            Return m_selectors.Keys
        End Get
    End Property
End Class

Public Class PortalSelectorListItem
    Inherits PortalItemSimple

    ''' <summary>
    ''' Replaces the item's settings with the selector list, so setting lookups on this item read
    ''' selectors.
    ''' </summary>
    Public Sub New(ByVal SiteInfo As PortalSites.SiteInfo, ByVal Settings As PortalSelectorList)
        MyBase.New(New PortalItemRepositoryMemory(SiteInfo))
        m_itemSettings = Settings
    End Sub

    Public ReadOnly Property SelectorList() As PortalSelectorList
        Get
            Return m_itemSettings
        End Get
    End Property
    ''' <summary>
    ''' Every role index reports Everyone, and assignments are ignored.
    ''' </summary>
    Default Public Overrides Property ItemRoles(ByVal which As Integer) As String
        Get
            Return "Everyone"
        End Get
        Set(ByVal Value As String)

        End Set
    End Property

End Class
