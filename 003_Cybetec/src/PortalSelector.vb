' Holds one named selector value for the portal and announces changes through the three selector
' events. Every write goes through ChangeValue. ChangeValue turns a portal item into a Hashtable
' of its id and settings, raises SelectorChanging before storing the value, and raises
' SelectorChanged or SelectorInitialized after. A per-session table of selector names makes it
' ignore writes to a selector that is already mid-change. Reads through Value or the default
' Member property return either the whole value or one member of a stored Hashtable.
Imports System.Web
Imports PortalData
Imports Cybetec.ExpressionEvaluator

Public Class PortalSelector
    Implements IComparable
    Implements IPortalSelectable
    Implements IValue
    Public Class SystemSelectors
        Public Const OnlyShowCommonSettings = "$OnlyCommon"
    End Class


    Public Const UrlParamSelectorPrefix As Char = "?"c


    Public Name As String

    Private m_value As Object

    Private m_changed As Boolean = False
    ''' <summary>
    ''' MEMBER_ALL is the member name that returns the whole stored Hashtable. MEMBER_ID is the key
    ''' holding the item id, which is also what reads return when no member is named.
    ''' </summary>
    Public Const MEMBER_ALL As String = "__raw"
    Public Const MEMBER_ID As String = "__id"

    ''' <summary>
    ''' Orders selectors by name using String.Compare; obj2 must be a PortalSelector.
    ''' </summary>
    Public Overridable Function CompareTo(ByVal obj2 As Object) As Integer Implements System.IComparable.CompareTo
        Dim mySel2 As PortalSelector = obj2
        Return String.Compare(Name, mySel2.Name)
    End Function

    ''' <summary>
    ''' Names need at least two characters: "$OnlyCommon" qualifies, "$" alone does not.
    ''' IsUrlParamSelector applies the same rule to the ? prefix.
    ''' </summary>
    Public Shared Function IsSystemSelector(ByVal selectorName As String)
        Return selectorName.Length > 1 AndAlso selectorName(0) = "$"c
    End Function
    Public Shared Function IsUrlParamSelector(ByVal selectorName As String)
        Return selectorName.Length > 1 AndAlso selectorName(0) = UrlParamSelectorPrefix
    End Function


    Public Sub New(ByVal Name As String, Optional ByVal value As Object = Nothing)
        Me.Name = Name
        m_value = value
    End Sub
    Public Property Changed() As Boolean
        Get
            Return m_changed
        End Get
        Set(ByVal value As Boolean)
            m_changed = value
        End Set
    End Property

    ''' <summary>
    ''' Example: an item with id 7 and a Color setting becomes a Hashtable with __id 7 and Color
    ''' mapped to its value. Any other object passes through unchanged.
    ''' </summary>
    Private Function SerializableValue(ByVal obj As Object) As Object
        If TypeOf obj Is IPortalItem Then
            Dim item As IPortalItem = obj
            Dim RetVal As New Hashtable
            RetVal(MEMBER_ID) = item.ItemID
            For Each set_ As String In item.ItemSettings(True)
                Dim set__value As Object = Nothing
                If item.ItemSettings.FindSetting(set_, set__value, True, Nothing) Then
                    RetVal(set_) = set__value
                End If
            Next
            Return RetVal
        End If
        Return obj
    End Function

    Private m_initialized As Boolean = False

    Public Property Initialized() As Boolean
        Get
            Return m_initialized
        End Get
        Set(ByVal value As Boolean)
            m_initialized = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the value and raises SelectorInitialized, without SelectorChanging.
    ''' </summary>
    Public Sub Initialize(ByVal value As Object)
        ChangeValue(value, Nothing, True)
    End Sub

    Private Sub ChangeValue(ByVal value As Object, ByVal memberName As String, ByVal initializing As Boolean)
        Dim checktable As Hashtable
        ' The guard table lives in session state, is shared by all selectors in the session and is
        ' keyed by name. Without a session the change is dropped.
        Try
            checktable = HttpContext.Current.Session("SelChk")

            If checktable Is Nothing Then
                checktable = New Hashtable
                HttpContext.Current.Session("SelChk") = checktable
            End If

        Catch
            Exit Sub
        End Try

        ' A handler that writes back to this same selector during its own change reaches here and
        ' is only traced.
        If checktable.ContainsKey(Me.Name) Then
            PortalTrace.Current.Trace(PortalTrace.TraceTypeSelectors, "Cyclical Change Ignored", Me.Name, PortalHelper.DumpToString(value), Nothing)
            Exit Sub
        End If
        Dim traceItem As PortalTrace.TraceItem = Nothing
        Try
            checktable.Add(Me.Name, Nothing)
            Dim args As New IPortalSelectable.SelectorChangedEventArgs()
            value = SerializableValue(value)
            args.Name = Name
            args.Member = memberName
            args.Value = value
            If TypeOf value Is Hashtable Then
                args.IDValue = DirectCast(value, Hashtable)(MEMBER_ID)
            Else
                args.IDValue = value
            End If
            args.PrevValue = m_value

            Changed = True
            ' SelectorChanging runs before m_value is replaced, so its handlers still read the old
            ' value. SelectorChanged and SelectorInitialized run after the new value is stored.
            If Not initializing Then RaiseEvent SelectorChanging(Me, args)
            traceItem = PortalTrace.Current.TraceBegin(PortalTrace.TraceTypeSelectors, "Selector Change", Me.Name, PortalHelper.DumpToString(value), Nothing)
            Initialized = True
            m_value = value
            If initializing Then
                RaiseEvent SelectorInitialized(Me, args)
            Else
                RaiseEvent SelectorChanged(Me, args)
            End If
        Finally
            If traceItem IsNot Nothing Then traceItem.TraceEnd()
            ' Removed in Finally so an exception thrown by a handler does not block later changes
            ' of this selector.
            checktable.Remove(Me.Name)
        End Try
    End Sub

    Public Property Value(Optional ByVal memberName As String = Nothing) As Object Implements IValue.Value
        Get
            ' Example: with {__id: 7, Color: red} stored, Value() gives 7, Value("Color") gives
            ' red and Value("__raw") gives the table. A non-table value is returned whatever
            ' member is asked for.
            If TypeOf m_value Is Hashtable AndAlso memberName <> MEMBER_ALL Then
                'Use value for member __***
                If memberName Is Nothing Then memberName = MEMBER_ID
                Return DirectCast(m_value, Hashtable)(memberName)
            End If
            Return m_value
        End Get
        Set(ByVal Value As Object)
            Me.ChangeValue(Value, memberName, False)
        End Set
    End Property

    Default Public ReadOnly Property Member(ByVal memberName As String) As Object Implements IPortalSelectable.Member
        Get
            Return Value(memberName)
        End Get
    End Property

    Public Event SelectorChanged(ByVal sender As Object, ByVal sca As IPortalSelectable.SelectorChangedEventArgs) Implements IPortalSelectable.SelectorChanged
    Public Event SelectorChanging(ByVal sender As Object, ByVal sca As IPortalSelectable.SelectorChangedEventArgs) Implements IPortalSelectable.SelectorChanging
    Public Event SelectorInitialized(ByVal sender As Object, ByVal sca As IPortalSelectable.SelectorChangedEventArgs) Implements IPortalSelectable.SelectorInitialized
End Class
