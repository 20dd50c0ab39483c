' Renders a grid view as a month calendar driven by a date held in a session selector. Setting
' PaneContext hooks the selector's change event so a new date rebinds the grid, and makes the Day
' sub-item use the single-date repository. BuildGridAreas hands every scope except week and day to
' BuildMonthlyGridAreas, which writes one table row per week. For each day cell it filters the
' bound items to that day, feeds the date and count into a PortalItemRepSingleDate and places a
' pane built from the Day item. Header and footer sub-items are forced to span the week and
' receive a PortalItemRepSingleMonth with the viewed month. Navigation commands shift the
' selector's date and rebind.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections
Imports System.Web.UI.HtmlControls

''' <summary>
''' Show a grid of items based on fields from the item bound to the pane
''' </summary>
Public Class PortalCalendarView
    Inherits PortalGridView

    ''' <summary>
    ''' Descriptors for the fields added in GetAdminFieldList: the selector name, and the item
    ''' fields that hold an entry's start, end and duration.
    ''' </summary>
    Public Shared ViewDataDateSelector As New FieldDescriptor(FieldGroups.ViewData, "Date Selector", 100)
    Public Shared ViewDataDateStart As New FieldDescriptor(FieldGroups.ViewData, "Date Start", 100)
    Public Shared ViewDataDateEnd As New FieldDescriptor(FieldGroups.ViewData, "Date End", 100)
    Public Shared ViewDataDuration As New FieldDescriptor(FieldGroups.ViewData, "Duration", 100)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Get the day item
    ''' </summary>
    Public ReadOnly Property DayItem() As IPortalItem
        Get
            ' The Day sub-item of the pane item is the template for every day cell. PaneContext
            ' must be set before this is read.
            Return PortalItemHelper.GetSubItem(PaneContext.Item, "Day", True, "Standard.PortalGridDaySection", Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Set up context things
    ''' </summary>
    Public Overrides Property PaneContext() As PortalData.DataContext
        Get
            Return MyBase.PaneContext
        End Get
        Set(ByVal Value As PortalData.DataContext)
            ' Unhooks from the selector of the current context before replacing it, because
            ' DateSelector resolves the selector from whatever context is current.
            If PaneContext IsNot Nothing AndAlso PaneContext.Item IsNot Nothing Then
                RemoveHandler DateSelector.SelectorChanged, AddressOf OnSelectorChanged
            End If
            MyBase.PaneContext = Value
            If Not (Value Is Nothing) Then
                With DateSelector
                    AddHandler .SelectorChanged, AddressOf OnSelectorChanged
                End With
                Dim paneItem As IPortalItem = Value.Item
                '' make sure our edit pane is the correct one
                paneItem.Value("DataProvider") = ""
                Dim dayItem As IPortalItem = Me.DayItem
                ' Makes the Day item build a PortalItemRepSingleDate, which BuildMonthlyGridAreas
                ' relies on to pass each cell's date. Saving only on a mismatch avoids writing the
                ' item every time the context is set.
                If (dayItem.Value("DataProvider") <> "Cybetec.PortalItemRepSingleDate") Then
                    dayItem.Value("DataProvider") = "Cybetec.PortalItemRepSingleDate"
                    dayItem.Save()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Get our view data
    ''' </summary>
    Protected ReadOnly Property DateSelector() As PortalSelector
        Get
            ' find the selector that holds the date to display
            If Me.PaneContext IsNot Nothing AndAlso Me.PaneContext.Item IsNot Nothing Then
                ' The name comes from the ListSelector setting, or from the item's name when that
                ' is empty. It is looked up in the session's selectors, so panes naming the same
                ' selector read the same date.
                Dim selectorName As String = Me.PaneContext.Item.Value("ListSelector")
                If (selectorName = "") Then
                    selectorName = Me.PaneContext.Item.ItemName
                End If
                Return Me.PaneContext.SessionContext.Selectors(selectorName)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' If the selector changes, rebind the grid
    ''' </summary>
    Protected Sub OnSelectorChanged(ByVal sender As Object, ByVal scArgs As IPortalSelectable.SelectorChangedEventArgs)
        ' Rebinding rebuilds the grid for the selector's new date.
        Me.DataBind()
    End Sub

    ''' <summary>
    ''' Get administration fields for the calendar view
    ''' </summary>
    ''' <param name="context"></param>
    Public Overrides ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As ArrayList
        Get
            Dim fieldList As ArrayList = MyBase.GetAdminFieldList(context)
            ' Calendar fields are offered only when the item is adminable; otherwise the base list
            ' is returned unchanged.
            If (context.Item.IsAdminable) Then
                fieldList.Add(New PortalField(context.Item, "DateSelector", ViewDataDateSelector, 20, False, True))
                PortalData.DataCollection.CreateFieldSettingChoice( _
                    fieldList, _
                    context.Item, _
                    "DateStartField", _
                    ViewDataDateStart, _
                    context, _
                    False, _
                    False, _
                    True, _
                    False, _
                    True, _
                    True)
                PortalData.DataCollection.CreateFieldSettingChoice( _
                    fieldList, _
                    context.Item, _
                    "DateEndField", _
                    ViewDataDateEnd, _
                    context, _
                    False, _
                    False, _
                    True, _
                    False, _
                    True, _
                    True)
                PortalData.DataCollection.CreateFieldSettingChoice( _
                    fieldList, _
                    context.Item, _
                    "DateDurationField", _
                    ViewDataDuration, _
                    context, _
                    False, _
                    False, _
                    True, _
                    False, _
                    True, _
                    True)
            End If

            Return fieldList
        End Get
    End Property

    ''' <summary>
    ''' Keeps items whose date field lies in the half-open range from startdate up to, but not
    ''' including, enddate. For a day cell running from one midnight to the next, an entry at 23:59
    ''' is kept and one at the next midnight goes to the following cell. Date.MinValue is the
    ''' fallback passed to SafeCDate. A Nothing list yields an empty list.
    ''' </summary>
    Protected Function FilterByDateRange( _
            ByVal items As IList, _
            ByVal settingName As String, _
            ByVal startdate As Date, _
            ByVal enddate As Date _
            ) As IList
        Dim list As ArrayList = New ArrayList()
        If Not items Is Nothing Then
            For Each item As IPortalItem In items
                Dim instance As Date = PortalHelper.SafeCDate(item.Value(settingName), Date.MinValue)
                If (instance >= startdate And instance < enddate) Then
                    list.Add(item)
                End If
            Next
        End If
        Return list
    End Function

    Public ReadOnly Property ViewDate() As Date
        Get
            ' Date.Today is the fallback passed to SafeCDate, so with no usable selector value the
            ' current month is shown.
            Return PortalHelper.SafeCDate(Me.DateSelector.Value(Nothing), Date.Today)
        End Get
    End Property

    Protected Overridable Function BuildMonthlyGridAreas( _
            ByVal items As IList, _
            ByVal destTable As HtmlTable, _
            ByVal destTableRow As HtmlTableRow _
            ) As PortalGridView.GridArea.GridAreaCollection
        Dim shownDate As Date = Me.ViewDate

        ' get our field names
        Dim selectedDateFieldName As String = Me.PaneContext.Item.Value("DateStartField")
        ' Entries are placed by the DateStartField setting, which defaults to a field named Date;
        ' the end and duration settings are not read here.
        If selectedDateFieldName = "" Then selectedDateFieldName = "Date"

        ' get our month start and end
        Dim year As Int32 = shownDate.Year
        Dim month As Int32 = shownDate.Month
        Dim daysinmonth As Int32 = Date.DaysInMonth(year, month)

        ' set the start date to the first day of the month, move back
        ' to get to an actual day.  Counting on actual day to be the first/monday or else. . .
        Dim cursorDate As Date = New Date(year, month, 1)
        ' Exclusive end of the viewed month: the first day of the following month.
        Dim cursorDateEnd As Date = cursorDate.AddMonths(1)
        Dim firstDOW As DayOfWeek = cursorDate.DayOfWeek
        ' \ is integer division here, giving the number of rows. For a 31-day month starting
        ' Saturday (6): (31+6+6)\7 = 6. For a 28-day month starting Sunday: 34\7 = 4.
        Dim weeksinmonth As Double = ((daysinmonth + CInt(firstDOW) + 6) \ 7)

        ' Those cases give CInt(100/6) = 17 and CInt(100/4) = 25 percent per row.
        Dim gridHeight As Int32 = CInt(100 / weeksinmonth)

        Dim itemdayget As IPortalItem = Me.DayItem
        Dim styleSvc As PortalStyles = Me.PaneContext.Site.Styles

        ' find the start date
        cursorDate = cursorDate.AddDays(-CInt(firstDOW))
        ' The test runs only at the start of each row, so the last row is filled out with days of
        ' the next month. A 30-day month starting on Wednesday covers 33 days from that Sunday and
        ' ends after five rows of seven.
        Do Until (cursorDate >= cursorDateEnd)

            Dim newrow As New HtmlTableRow
            newrow.EnableViewState = False
            destTable.Rows.Add(newrow)

            ' firstDOW is reused as the column counter; cursorDate advances one day per column at
            ' the bottom of the loop.
            For firstDOW = DayOfWeek.Sunday To DayOfWeek.Saturday
                ' Every cell gets its own context on the shared Day item, which is used both for
                ' styling and for building the repository.
                Dim itemcontext As PortalData.DataContext = New PortalData.DataContext(PaneContext, itemdayget, Me)
                Dim c As New HtmlTableCell()
                c.EnableViewState = False
                Dim style As PortalStyles.PortalStyleReference = Nothing
                If (Not styleSvc Is Nothing) Then
                    style = styleSvc.ThemedStyle(itemdayget, PortalStyleThemeComponent.Surround, itemdayget, itemcontext, "PaneSurroundStyle", True)
                End If
                If (Not style Is Nothing) Then
                    c.Attributes.Add("class", style.CSSClass)
                End If
                c.Style("Width") = IIf( _
                    (firstDOW = DayOfWeek.Saturday OrElse firstDOW = DayOfWeek.Sunday), _
                    "14%", _
                    "15%" _
                    )
                c.Style("Height") = gridHeight & "%"
                newrow.Cells.Add(c)

                ' build the cell stuff
                ' find out which collection of items to display in the cell
                Dim curdayeoc As Date = cursorDate.AddDays(1)
                Dim curdayday As Int32 = cursorDate.Day

                Dim items_for_day As IList = _
                     Me.FilterByDateRange(items, selectedDateFieldName, cursorDate, curdayeoc)

                ' A fresh repository is built for each cell. Because the PaneContext setter forces
                ' the Day item's provider, it receives the cell's date, the number of entries on
                ' that day, and the viewed date used for its InMonth flag.
                Dim dataCollection As IPortalItemRepository = _
                     PortalData.DataCollection.BuildRepositoryFromItem(itemdayget, itemcontext, Nothing, Nothing, 0)

                If (TypeOf dataCollection Is PortalItemRepSingleDate) Then
                    CType(dataCollection, PortalItemRepSingleDate).SetData(cursorDate, _
                                                                           items_for_day.Count, _
                                                                           shownDate)
                End If

                ' Only the viewed month's 1st is built with this view's ShowMode. The previous
                ' month's 1st never appears, being more than six days back, and the next month's
                ' 1st fails the cursorDateEnd test. Every other cell shows normally.
                Dim assocPane As PortalPane = Me.BuildAreaContainer(itemdayget, _
                                                       items_for_day, _
                                                       dataCollection, _
                                                         IIf(curdayday = 1 And (cursorDate < cursorDateEnd), Me.ShowMode, ISubLayoutPane.ShowModeTypes.SHOW_NORMAL))

                ' DayOfYear keeps IDs distinct across the at most 42 consecutive days shown, since
                ' a span that crosses a year end pairs small numbers with large ones.
                assocPane.ID = "C" & cursorDate.DayOfYear
                c.Controls.Add(assocPane)

                cursorDate = curdayeoc
            Next
        Loop

        ' The cells have already been added to destTable, so an empty area collection is returned.
        Return New PortalGridView.GridArea.GridAreaCollection()
    End Function

    Protected Overrides Sub PrepareSubItem( _
        ByVal item As IPortalItem)
        ' if we're a "header" or "footer", enforce a particular setting
        Dim subType As String = PortalItemHelper.GetSubType(item)
        ' Header and footer items are given a seven-column span and the single-month provider, and
        ' are saved only when either setting differs.
        If (subType = "Header" Or subType = "Footer") Then
            If Not (item.ItemSettings.GetIntSetting("ForceColSpan", -1) = 7 _
              AndAlso _
              item.Value("DataProvider") = "Cybetec.PortalItemRepSingleMonth") Then
                item.Value("ForceColSpan") = "7"
                item.Value("DataProvider") = "Cybetec.PortalItemRepSingleMonth"
                item.Save()
            End If
        End If
    End Sub

    Protected Overrides Sub PrepareSubPane( _
        ByVal item As IPortalItem, _
        ByVal pane As System.Web.UI.Control)
        ' if we're a subpane of a "header" or "footer" of the
        ' main layout, make sure we have our SingleMonth item
        Dim subType As String = PortalItemHelper.GetSubType(item)
        ' Only layout panes under a header or footer get a data collection here; other sub-panes
        ' are left untouched by this method.
        If (TypeOf pane Is PortalLayoutPane AndAlso (subType = "Header" Or subType = "Footer")) Then
            Dim context As New PortalData.DataContext(PaneContext, item, Me)
            Dim assocData As IPortalItemRepository = _
                PortalData.DataCollection.BuildRepositoryFromItem(item, context, Nothing, Nothing, 0)
            If (TypeOf assocData Is PortalItemRepSingleMonth) Then
                Dim count As Int32 = 0
                ' Count is the size of the whole bound collection, or 0 when none is bound.
                If (Not Collection Is Nothing) Then count = Collection.Count
                CType(assocData, PortalItemRepSingleMonth).SetData(ViewDate, count)
            End If
            ' The repository is assigned even when it is not a PortalItemRepSingleMonth, in which
            ' case no month data was set on it.
            CType(pane, PortalLayoutPane).DataCollection = assocData
        End If
    End Sub

    Protected Overrides ReadOnly Property BodySectionRowVisible() As Object
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Create the grid areas for the calendar - either a day, week or month
    ''' each of which presents as a typical calendar display
    ''' </summary>
    Protected Overrides Function BuildGridAreas( _
            ByVal items As IList, _
            ByVal destTable As HtmlTable, _
            ByVal destTableRow As HtmlTableRow _
            ) As GridArea.GridAreaCollection
        Dim calendarScope As String = PaneContext.Item.Value("CalendarScope")

        ' A scope of week or day builds nothing and returns Nothing. Any other value, including an
        ' empty setting, produces the month grid.
        If calendarScope = "week" Then
        ElseIf calendarScope = "day" Then
        Else
            Return Me.BuildMonthlyGridAreas(items, destTable, destTableRow)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Override binding for item data to look for next/previous links
    ''' </summary>
    Protected Overrides Sub ItemDataBound(ByVal sender As Object, ByVal e As ILayoutPane.LayoutRepeaterItemEventArgs)
        ' adjust to handle prev/next buttons
        Dim handled As Boolean = True
        ' Navigation panes are shown and enabled whether or not a data item is bound, and they
        ' skip the base binding. Every other control, and data panes of any other type, go to the
        ' base class.
        If TypeOf e.Ctrl Is IDataPane Then
            Dim dataPane As IDataPane = CType(e.Ctrl, IDataPane)
            If (e.DataItem Is Nothing) Then
                Select Case (dataPane.DataType)
                    Case "prevmonth", "nextmonth", "prevyear", "nextyear", "today"
                        ' these types can be visible even if no item is present
                        e.Ctrl.Visible = True
                        dataPane.Enabled = True
                        handled = False
                End Select
            Else
                Select Case (dataPane.DataType)
                    Case "prevmonth", "nextmonth", "prevyear", "nextyear", "today"
                        e.Ctrl.Visible = True
                        dataPane.Enabled = True
                        handled = False
                End Select
            End If
        End If

        If handled Then
            MyBase.ItemDataBound(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Handle the various commands in this class
    ''' </summary>
    Protected Overrides Sub Item_Command(ByVal sender As Object, ByVal e As ICommandPane.CommandEventArgs)
        Dim handled As Boolean = True
        Dim item As IPortalItem = e.Context.DataItem

        ' Each navigation case reads the selector's date with Date.Today as the fallback, shifts
        ' it by a month or a year, stores it back and rebinds. Commands not listed fall through to
        ' the base class.
        Select Case (e.CommandName)
            Case "prevmonth"
                Dim currentDate As Date = PortalHelper.SafeCDate(Me.DateSelector.Value(Nothing), Date.Today)
                ' AddMonths keeps the day where it can and otherwise uses the last day of the
                ' target month, so the 31st stepped into a 30-day month becomes the 30th; only the
                ' month matters to the grid.
                Me.DateSelector.Value(Nothing) = currentDate.AddMonths(-1)
                Me.DataBind()
            Case "nextmonth"
                Dim currentDate As Date = PortalHelper.SafeCDate(Me.DateSelector.Value(Nothing), Date.Today)
                Me.DateSelector.Value(Nothing) = currentDate.AddMonths(1)
                Me.DataBind()
            Case "prevyear"
                Dim currentDate As Date = PortalHelper.SafeCDate(Me.DateSelector.Value(Nothing), Date.Today)
                Me.DateSelector.Value(Nothing) = currentDate.AddYears(-1)
                Me.DataBind()
            Case "nextyear"
                Dim currentDate As Date = PortalHelper.SafeCDate(Me.DateSelector.Value(Nothing), Date.Today)
                Me.DateSelector.Value(Nothing) = currentDate.AddYears(1)
                Me.DataBind()
            Case "today"
                ' The current date replaces the stored one, so the grid returns to the current
                ' month.
                Me.DateSelector.Value(Nothing) = Date.Today
                Me.DataBind()
            Case Else
                handled = False
        End Select

        If (handled = False) Then
            MyBase.Item_Command(sender, e)
        End If
    End Sub

End Class
