' Keeps a per-session, nested log of trace entries and shows it as HTML or as portal items.
' PortalTrace.Current fetches or creates the instance in session state. TraceBegin opens a scope
' by pushing it on a stack and raising the nesting level, TraceEnd closes it, and the Trace
' overloads add single entries at the current level. These calls update the list, stack and level
' under the list's SyncRoot lock. While tracing is off they return the instance's placeholder item
' and record nothing.
Imports System.Web
Imports System.Reflection
Public Class PortalTrace

    ''' <summary>
    ''' Render compares item.Type by reference against TraceTypeMarker and colours rows by Color. A
    ''' new TraceType titled "Marker" would therefore not get marker styling.
    ''' </summary>
    Public Shared TraceTypeNone As New TraceType("None", Drawing.Color.Black)
    Public Shared TraceTypeMarker As New TraceType("Marker", Drawing.Color.Black)
    Public Shared TraceTypeSelectors As New TraceType("Selectors", Drawing.Color.Green)
    Public Shared TraceTypeDatabase As New TraceType("Database", Drawing.Color.Blue)
    Public Shared TraceTypeNavigation As New TraceType("Navigation", Drawing.Color.Black)
    Public Shared TraceTypeListState As New TraceType("List State", Drawing.Color.DarkGreen)
    Public Shared TraceTypeAction As New TraceType("Action", Drawing.Color.Purple)
    Public Shared TraceTypeError As New TraceType("Error", Drawing.Color.Red)
    Public Shared TraceTypeWarning As New TraceType("Warning", Drawing.Color.Orange)
    Public Shared TraceTypeCache As New TraceType("Cache", Drawing.Color.Gray)
    Public Shared TraceTypeInfo As New TraceType("Info", Drawing.Color.Gray)

    Private m_list As New TraceItemCollection
    Private m_stack As New Stack
    Private m_currentLevel As Integer = 0
    ''' <summary>
    ''' Reaching this count triggers trimming in Add, but the list can still grow past it when no
    ''' leading top-level block can be removed.
    ''' </summary>
    Private m_maxitems As Integer = 150
    Private m_maxtoplevelitems As Integer = 25
    Private m_lastItemID As Integer = 0
    Private m_tracing As Boolean = False
    ''' <summary>
    ''' Returned while tracing is off. It is built without a trace, so its ItemID stays -1 and its
    ''' own TraceEnd does nothing. PortalTrace.TraceEnd recognises it by reference.
    ''' </summary>
    Private m_dummyTraceItem As New TraceItem(Nothing, 0, TraceTypeNone, Nothing, Nothing, Nothing, Nothing)

    ''' <summary>
    ''' The initial tracing state comes from configuration for the current request, so a context
    ''' must exist here; the Tracing property can change it later.
    ''' </summary>
    Public Sub New()
        m_tracing = CybetecConfigSection.Current(HttpContext.Current).Trace
    End Sub

    Public Class TraceType
        Public Sub New(ByVal title As String, ByVal color As Drawing.Color)
            Me.Title = title
            Me.Color = color
        End Sub
        Public Title As String
        Public Color As Drawing.Color

        Public Overrides Function ToString() As String
            Return Me.Title
        End Function
    End Class

    ''' <summary>
    ''' Level is the nesting depth at creation; Details are extra objects shown as sub-rows. Only
    ''' items from TraceBegin hold a back-reference to their trace, so calling TraceEnd on items
    ''' from Trace does nothing.
    ''' </summary>
    Public Class TraceItem
        Public ItemID As Integer = -1
        Public Level As Integer = 0
        Public Type As TraceType
        Public Title As String
        Public Details() As Object
        Public Expanded As Boolean = False
        Public Expandable As Boolean = False
        Public Name As String
        Public Value As String

        Private m_trace As PortalTrace

        Public Sub New(ByVal trace As PortalTrace, ByVal level As Integer, ByVal type As TraceType, ByVal title As String, ByVal name As String, ByVal value As String, ByVal details() As Object)
            ' An ID is taken only when an owning trace is given; the placeholder keeps -1.
            If (Not trace Is Nothing) Then ItemID = trace.GetUniqueItemID()
            Me.Level = level
            Me.Type = type
            Me.Title = title
            Me.Details = details
            Me.Name = name
            Me.Value = value
        End Sub
        Public Sub TraceBegin(ByVal trace As PortalTrace)
            m_trace = trace
        End Sub
        ''' <summary>
        ''' Clearing m_trace makes a second TraceEnd call harmless.
        ''' </summary>
        Public Sub TraceEnd()
            If (Not m_trace Is Nothing) Then
                m_trace.TraceEnd(Me)
                m_trace = Nothing
            End If
        End Sub
    End Class

    Public Class TraceItemCollection
        Inherits CollectionBase

        Public Default Property Item(ByVal index As Integer) As TraceItem
            Get
                Return List(index)
            End Get
            Set(ByVal value As TraceItem)
                List(index) = value
            End Set
        End Property

        Public Function Add(ByVal item As TraceItem) As Integer
            Return List.Add(item)
        End Function

        ''' <summary>
        ''' Returns the inner list's lock object. TraceBegin, TraceEnd and the detailed Trace
        ''' overload lock on it while changing shared state.
        ''' </summary>
        Public Function SyncRoot()
            Return List.SyncRoot
        End Function
    End Class

    ''' <summary>
    ''' The counter belongs to the instance, so IDs start at 1 and are unique within one session's
    ''' trace. Clear does not reset it, so IDs keep rising.
    ''' </summary>
    Public Function GetUniqueItemID() As Integer
        m_lastItemID += 1
        Return m_lastItemID
    End Function

    ''' <summary>
    ''' The item takes the current level, and then the level rises so later entries nest under it
    ''' until it is ended. For example, begin A sits at level 0, begin B at 1, and a Trace call
    ''' after them at 2.
    ''' </summary>
    Public Function TraceBegin(ByVal type As TraceType, ByVal title As String, ByVal name As String, ByVal value As String, Optional ByVal details() As Object = Nothing) As TraceItem
        SyncLock m_list.SyncRoot
            ' Checked inside the lock, so a disabled trace returns the placeholder without
            ' touching the stack or level.
            If Not m_tracing Then Return m_dummyTraceItem
            Dim item As New TraceItem(Me, m_currentLevel, type, title, name, value, details)
            m_stack.Push(item)
            Add(item)
            m_currentLevel += 1
            ' Gives the item a back-reference so item.TraceEnd() can close it without the caller
            ' holding the trace.
            item.TraceBegin(Me)
            Return item
        End SyncLock
    End Function

    ''' <summary>
    ''' Closes item together with any scopes opened after it and never closed, restoring the level
    ''' it had. For example, with A (0), B (1) and C (2) open, ending A pops C, then B, then A, and
    ''' the level returns to 0.
    ''' </summary>
    Public Sub TraceEnd(ByVal item As TraceItem)
        If (item Is m_dummyTraceItem) Then Return
        SyncLock m_list.SyncRoot
            ' Items already popped, such as inner scopes closed by ending an outer one, are
            ' ignored, so a repeated end leaves the stack alone.
            If Not m_stack.Contains(item) Then Return
            While m_stack.Peek() IsNot item
                m_stack.Pop()
                m_currentLevel -= 1
            End While
            m_stack.Pop()
            m_currentLevel -= 1
        End SyncLock
    End Sub

    ''' <summary>
    ''' Every branch records the title "Error" and puts the caller's title or the notice name in
    ''' other columns. When the first evidence is an exception, its message becomes the value and
    ''' all evidence becomes details. Otherwise the notice name is the value and its Params are the
    ''' details.
    ''' </summary>
    Public Function Trace(ByVal type As TraceType, ByVal title As String, ByVal notice As PortalNotice) As TraceItem
        If (Not notice Is Nothing) Then
            If (Not notice.Evidence Is Nothing) AndAlso (notice.Evidence.Length > 0) AndAlso (TypeOf (notice.Evidence(0)) Is Exception) Then
                Return Trace(type, "Error", notice.Name, notice.Evidence(0).Message, notice.Evidence)
            Else
                Return Trace(type, "Error", title, notice.Name, notice.Params)
            End If
        Else
            Return Trace(type, "Error", title, "")
        End If
    End Function

    ''' <summary>
    ''' Stores the stack trace as a single string detail, which Render prints in the value column.
    ''' </summary>
    Public Function Trace(ByVal type As TraceType, ByVal title As String, ByVal ex As Exception) As TraceItem
        If (Not ex Is Nothing) Then
            Return Trace(type, "Error", title, ex.Message, New Object() {ex.StackTrace})
        Else
            Return Trace(type, "Error", title, "")
        End If
    End Function

    ''' <summary>
    ''' Adds one entry at the current level without touching the stack or level; value is converted
    ''' to String for the item.
    ''' </summary>
    Public Function Trace(ByVal type As TraceType, ByVal title As String, ByVal name As String, ByVal value As Object, ByVal ParamArray details() As Object) As TraceItem
        ' Returns before taking the lock when tracing is off.
        If Not m_tracing Then Return m_dummyTraceItem
        SyncLock m_list.SyncRoot
            Dim item As New TraceItem(Me, m_currentLevel, type, title, name, value, details)
            Add(item)
            Return item
        End SyncLock
    End Function

    ''' <summary>
    ''' Keeps one trace per session under a fixed key, created on the first call in that session; a
    ''' current request with session state is required.
    ''' </summary>
    Public Shared Function Current() As PortalTrace
        Dim result As PortalTrace = HttpContext.Current.Session("__PortalTrace")
        If (result Is Nothing) Then
            result = New PortalTrace()
            HttpContext.Current.Session("__PortalTrace") = result
        End If
        Return result
    End Function

    ''' <summary>
    ''' Once the list reaches m_maxitems, this drops the oldest top-level block before appending:
    ''' entries from index 0 up to the next level-0 entry. With 150 entries and level-0 at 0, 40 and
    ''' 100, indexes 0-39 are removed, leaving 110 before the new item. The block starting at the
    ''' last level-0 entry is never removed, so nothing is trimmed unless at least two level-0
    ''' entries exist past index 0.
    ''' </summary>
    Private Sub Add(ByVal item As TraceItem)
        If m_list.Count >= m_maxitems Then
            Dim i As Integer
            ' Finds the last level-0 entry. i keeps its index, or -1 if there is none, and becomes
            ' the bound of the next loop.
            For i = m_list.Count - 1 To 0 Step -1
                If m_list(i).Level = 0 Then
                    Exit For
                End If
            Next
            ' The bound i - 1 is evaluated once from the index found above, before i is reused as
            ' the counter. Starting at 1 guarantees that at least one entry is removed.
            For i = 1 To i - 1
                If m_list(i).Level = 0 Then
                    ' Deleting from the highest index down keeps the remaining lower indexes
                    ' valid.
                    For j As Integer = i - 1 To 0 Step -1
                        m_list.RemoveAt(j)
                    Next
                    Exit For
                End If
            Next
        End If
        m_list.Add(item)
    End Sub

    ''' <summary>
    ''' Returns the live collection; Render and both repositories enumerate it directly.
    ''' </summary>
    Public ReadOnly Property Items() As TraceItemCollection
        Get
            Return m_list
        End Get
    End Property

    Public Property Tracing() As Boolean
        Get
            Return m_tracing
        End Get
        Set(ByVal value As Boolean)
            m_tracing = value
        End Set
    End Property

    ''' <summary>
    ''' Resets entries, open scopes and the level, but not the ID counter or the tracing flag, and
    ''' does not take the lock.
    ''' </summary>
    Sub Clear()
        m_list.Clear()
        m_stack.Clear()
        m_currentLevel = 0
    End Sub

    ''' <summary>
    ''' Writes the trace from Current, which is not necessarily this instance, as a table with a
    ''' fixed header and a scrolling body. Each entry becomes a row coloured by its type, with its
    ''' title indented by two non-breaking spaces per level, followed by one grey row per detail.
    ''' </summary>
    Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        writer.WriteLine("<style> table.trace th { border: solid 1px black; } table.trace span { white-space: nowrap; text-overflow: ellipsis; } .marker td {border-top: solid 1px black; border-bottom: solid 1px black;} </style>")
        writer.WriteLine("<table height=""100%"" class=trace style=""border: solid 1px black; table-layout: fixed; font-family: Verdana, Arial; font-size: 11px; border-collapse: collapse;"">")
        writer.WriteLine("<cols><col width=110 /><col width=200 /><col width=300 /><col width=100% /></cols>")
        writer.WriteLine("<tr style=""height:20px""><th>Type</th><th>Description</th><th>Name</th><th>Value</th></tr>")
        writer.WriteLine("<tr style=""height:100%""><td colspan=4><div style=""height: 100%; width:100%; position: relative; overflow-y: auto;"">")
        writer.WriteLine("<table class=trace style=""table-layout: fixed; font-family: Verdana, Arial; font-size: 11px; border-collapse: collapse;"">")
        writer.WriteLine("<cols><col width=110 /><col width=200 /><col width=300 /><col width=100% /></cols>")
        Dim item As PortalTrace.TraceItem
        For Each item In Current.Items
            Dim class_ As String = ""
            If (item.Type Is PortalTrace.TraceTypeMarker) Then class_ = " class=""marker"""
            ' The colour becomes six hex digits from RGB; for example, Red gives FF0000 and Orange
            ' gives FFA500.
            Dim style As String = " style=""color: #" & item.Type.Color.R.ToString("X2") & item.Type.Color.G.ToString("X2") & item.Type.Color.B.ToString("X2") & """"
            writer.Write("<tr" & class_ & style & "><td>")
            writer.Write(HttpUtility.HtmlEncode(item.Type.ToString))
            writer.Write("</td><td" & style & "><span>")
            ' Level 2 writes four &nbsp; before the title.
            For i As Integer = 0 To item.Level - 1
                writer.Write("&nbsp;&nbsp;")
            Next
            writer.Write(HttpUtility.HtmlEncode(item.Title))
            writer.Write("</span></td><td><span>")
            writer.Write(HttpUtility.HtmlEncode(SafeCStr(item.Name)))
            writer.Write("&nbsp;</span></td><td><span>")
            writer.Write(HttpUtility.HtmlEncode(SafeCStr(item.Value)))
            writer.WriteLine("&nbsp;</span></td></tr>")

            If Not item.Details Is Nothing Then
                For Each detail As Object In item.Details
                    writer.Write("<tr><td></td><td></td><td style=""color: #808080""><span>&nbsp;&nbsp;")
                    ' Strings go straight to the value column; other objects are shown as a
                    ' Name/Value pair read through reflection.
                    If (TypeOf (detail) Is String) Then
                        writer.Write("</span></td><td><span>&nbsp;&nbsp;")
                        writer.Write(HttpUtility.HtmlEncode(CType(detail, String)))
                    Else
                        Dim m As PropertyInfo
                        ' Looks for a public instance Name property, ignoring case; objects
                        ' without one leave the name cell empty.
                        m = detail.GetType.GetProperty("Name", Reflection.BindingFlags.GetField Or Reflection.BindingFlags.GetProperty Or Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                        If (Not m Is Nothing) Then writer.Write(HttpUtility.HtmlEncode(SafeCStr(m.GetValue(detail, Nothing))))
                        writer.Write("</span></td><td style=""color: #808080""><span>&nbsp;&nbsp;")
                        m = detail.GetType.GetProperty("Value", Reflection.BindingFlags.GetField Or Reflection.BindingFlags.GetProperty Or Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                        ' Without a Value property, the whole object is dumped as the value.
                        If (Not m Is Nothing) Then
                            writer.Write(HttpUtility.HtmlEncode(DumpToString(m.GetValue(detail, Nothing))))
                        Else
                            writer.Write(HttpUtility.HtmlEncode(DumpToString(detail)))
                        End If
                    End If
                    writer.WriteLine("</span></td></tr>")
                Next
            End If
        Next
        writer.WriteLine("</div></table>")
        writer.WriteLine("</span></td></tr></table>")
    End Sub

End Class

''' <summary>
''' Exposes the session's trace entries as in-memory portal items, one per entry, with its fields as
''' settings, filtered by data-link criteria.
''' </summary>
Public Class PortalTraceRepository
    Inherits PortalItemRepositoryMemory

    Public Overloads Overrides Function GetAdminFieldList(ByVal item As Cybetec.IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal getOnly As Boolean = False) As System.Collections.IList
        Dim list As New ArrayList
        PortalData.DataCollection.DataLinkTest.AdminFieldList(list, item, context)
        Return list
    End Function

    Public Overrides Function BuildFromItem(ByVal paneItem As Cybetec.IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal options As Cybetec.IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As Cybetec.IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean
        Static settingsList As String() = New String() {"ItemID", "Indentation", "Expanded", "Expandable", "Title", "Type", "Name", "Value"}
        ' Adds these setting names to the inherited m_settingsList on each build call.
        m_settingsList.AddRange(settingsList)

        Criteria = New PortalData.DataCollection.DataLinkTest(context)
        ' The ItemID criterion, read through SafeCInt with default 0, selects one entry, and 0
        ' selects every entry. The integer is held as a String and converted back for the
        ' comparison.
        Dim id As String = SafeCInt(Criteria("ItemID"), 0)

        For Each traceItem As PortalTrace.TraceItem In PortalTrace.Current.Items
            If id = 0 OrElse traceItem.ItemID = id Then
                Dim item As Cybetec.IPortalItem = CreateItem(traceItem.ItemID)
                item.ItemSettings.SetSetting("ItemID", traceItem.ItemID)
                item.ItemSettings.SetSetting("Indentation", traceItem.Level)
                item.ItemSettings.SetSetting("Title", traceItem.Title)
                item.ItemSettings.SetSetting("Name", traceItem.Name)
                item.ItemSettings.SetSetting("Value", traceItem.Value)
                item.ItemSettings.SetSetting("Type", traceItem.Type.ToString)
                item.ItemSettings.SetSetting("Expanded", traceItem.Expanded)
                item.ItemSettings.SetSetting("Expandable", traceItem.Expandable)

                ' Items failing the criteria are detached instead of attached, so only matches
                ' reach the collection.
                If Criteria.Test(item) Then
                    Collection.AttachChild(item)
                Else
                    DetachItem(item)
                End If
            End If
        Next

        Return True
    End Function

End Class

''' <summary>
''' Flattens the details of the selected entries into portal items, one per detail, numbered from 1
''' across all entries. Each carries its parent entry's ItemID so it can be matched back.
''' </summary>
Public Class PortalTraceDetailsRepository
    Inherits PortalItemRepositoryMemory

    Public Overloads Overrides Function GetAdminFieldList(ByVal item As Cybetec.IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal getOnly As Boolean = False) As System.Collections.IList
        Dim list As New ArrayList
        PortalData.DataCollection.DataLinkTest.AdminFieldList(list, item, context)
        Return list
    End Function

    Public Overrides Function BuildFromItem(ByVal paneItem As Cybetec.IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal options As Cybetec.IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As Cybetec.IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean
        Static settingsList As String() = New String() {"ItemID", "Name", "Value", "Type"}
        m_settingsList.AddRange(settingsList)

        Criteria = New PortalData.DataCollection.DataLinkTest(context)
        Dim id As String = SafeCInt(Criteria("ItemID"), 0)

        Dim index As Integer = 1

        For Each traceItem As PortalTrace.TraceItem In PortalTrace.Current.Items
            ' Entries without details contribute nothing.
            If (id = 0 OrElse traceItem.ItemID = id) AndAlso Not traceItem.Details Is Nothing Then
                For Each detail As Object In traceItem.Details
                    Dim item As Cybetec.IPortalItem = CreateItem(index)
                    index += 1
                    item.ItemSettings.SetSetting("ItemID", traceItem.ItemID)
                    ' Type is the detail's runtime type name, for example String for an
                    ' exception's stack trace.
                    item.ItemSettings.SetSetting("Type", detail.GetType.Name)

                    If (TypeOf (detail) Is String) Then
                        item.ItemSettings.SetSetting("Value", detail)
                    Else
                        Dim m As PropertyInfo
                        ' Unlike Render, this lookup is case-sensitive, and the fallback value is
                        ' ToString rather than DumpToString.
                        m = detail.GetType.GetProperty("Name", Reflection.BindingFlags.GetField Or Reflection.BindingFlags.GetProperty Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                        If (Not m Is Nothing) Then item.ItemSettings.SetSetting("Name", m.GetValue(detail, Nothing))
                        m = detail.GetType.GetProperty("Value", Reflection.BindingFlags.GetField Or Reflection.BindingFlags.GetProperty Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                        If (Not m Is Nothing) Then
                            item.ItemSettings.SetSetting("Value", m.GetValue(detail, Nothing))
                        Else
                            item.ItemSettings.SetSetting("Value", detail.ToString)
                        End If
                    End If
                    If Criteria.Test(item) Then
                        Collection.AttachChild(item)
                    Else
                        DetachItem(item)
                    End If
                Next
            End If
        Next

        Return True
    End Function

End Class
