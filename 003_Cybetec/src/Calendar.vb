Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Represents the data for a calendar item returned by the calendar control.
''' </summary>
Public Class CalendarItem
    Inherits Control
    Implements INamingContainer

    ''' <summary>
    ''' Naming container that one instantiated template is built into. A date left at Nothing is
    ''' DateTime.MinValue; the day-of-week header items are created with that date.
    ''' </summary>
    Private _message As String = Nothing
    Private _date As DateTime = Nothing
    Private _cssclass As String = Nothing

    ''' <summary>
    ''' A new calendar item
    ''' </summary>
    ''' <param name="ItemDate">The Date</param>
    ''' <param name="Message">The message to show</param>
    Sub New(ItemDate As DateTime, Message As String)
        _date = ItemDate
        _message = Message
    End Sub

    ''' <summary>
    ''' The message represented by this item
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(value As String)
            _message = value
        End Set
    End Property

    ''' <summary>
    ''' The date represented by this item
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property ItemDate() As DateTime
        Get
            Return _date
        End Get
        Set(value As DateTime)
            _date = value
        End Set
    End Property

    ''' <summary>
    ''' CSS class to be added to the appropriate TD element by this item 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property CssClass() As String
        Get
            ' Calendar.PreRenderChild copies this onto the class attribute of the parent cell, so
            ' it only takes effect if set before PreRender.
            Return _cssclass
        End Get
        Set(value As String)
            _cssclass = value
        End Set
    End Property

End Class

''' <summary>
''' Calendar control used to show an overview of items and allow the user to navegate to (specific) other days.
''' </summary>
<ParseChildren(True)> _
<DefaultProperty("CalendarDate")> _
Public Class Calendar
    Inherits Control
    Implements INamingContainer

#Region "Privates"
    ''' <summary>
    ''' Style fields stay Nothing until their property getter is first read. CreateChildControls
    ''' passes the fields rather than the properties, so a style that is never configured is never
    ''' created.
    ''' </summary>
    Private m_calStyle As TableItemStyle
    Private m_selectedStyle As TableItemStyle
    Private m_weekendTemplate As ITemplate = Nothing
    Private m_weekendStyle As TableItemStyle
    Private m_todayTemplate As ITemplate = Nothing
    Private m_todayStyle As TableItemStyle
    Private m_dayTemplate As ITemplate = Nothing
    Private m_dayStyle As TableItemStyle
    Private m_headerTemplate As ITemplate = Nothing
    Private m_headerStyle As TableItemStyle
    Private m_dowTemplate As ITemplate = Nothing
    Private m_dowStyle As TableItemStyle
    Private m_outdayTemplate As ITemplate = Nothing
    Private m_outdayStyle As TableItemStyle
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised when the date is changed by the user.
    ''' </summary>
    ''' <remarks></remarks><param name="Sender"></param><param name="e"></param>
    Public Event DateChanged(Sender As Object, e As EventArgs)
#End Region

#Region "Properties"

    ''' <summary>
    ''' Set when the control is constructed; it survives postbacks only through SaveViewState and
    ''' LoadViewState.
    ''' </summary>
    Private m_date As DateTime = Today

    ''' <summary>
    ''' WithEvents: each LinkButton assigned in CreateChildControls is wired to the Handles methods
    ''' below without AddHandler.
    ''' </summary>
    Private WithEvents m_nextmonth As LinkButton
    Private WithEvents m_prevmonth As LinkButton

    ''' <summary>
    ''' The current date to show
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property CalendarDate() As DateTime
        Get
            Return m_date
        End Get
        Set(value As DateTime)
            ' Setting this does not raise DateChanged; only the navigation links raise it.
            m_date = value
        End Set
    End Property

    ''' <summary>
    ''' Style to be applied to the entire calendar
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <NotifyParentProperty(True), _
     Category("Style"), Description("The style to be applied to weekend days.")> _
    Public Overridable ReadOnly Property CalendarStyle() As TableItemStyle
        Get
            ' Created on first access. If view state tracking has already begun, the new style
            ' must start tracking too, or changes made to it now would not be recorded. The other
            ' style properties follow the same pattern.
            If m_calStyle Is Nothing Then
                m_calStyle = New TableItemStyle()
                If Me.IsTrackingViewState Then
                    CType(m_calStyle, IStateManager).TrackViewState()
                End If
            End If
            Return m_calStyle
        End Get
    End Property

    ''' <summary>
    ''' Style to be applied for the currently selected day.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <NotifyParentProperty(True), _
     Category("Style"), Description("The style to be applied to weekend days.")> _
    Public Overridable ReadOnly Property SelectedStyle() As TableItemStyle
        Get
            If m_selectedStyle Is Nothing Then
                m_selectedStyle = New TableItemStyle()
                If Me.IsTrackingViewState Then
                    CType(m_selectedStyle, IStateManager).TrackViewState()
                End If
            End If
            Return m_selectedStyle
        End Get
    End Property

    ''' <summary>
    ''' Template to be applied to weekend days
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <Browsable(False), _
     TemplateContainer(GetType(CalendarItem)), _
     Description("The content to be shown in weekend day.")> _
    Public Property WeekendTemplate() As ITemplate
        Get
            Return m_weekendTemplate
        End Get
        Set(value As ITemplate)
            m_weekendTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' Style to be applied to weekend days
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <NotifyParentProperty(True), _
   Category("Style"), Description("The style to be applied to weekend days.")> _
  Public Overridable ReadOnly Property WeekendStyle() As TableItemStyle
        Get
            If m_weekendStyle Is Nothing Then
                m_weekendStyle = New TableItemStyle()
                If Me.IsTrackingViewState Then
                    CType(m_weekendStyle, IStateManager).TrackViewState()
                End If
            End If
            Return m_weekendStyle
        End Get
    End Property

    ''' <summary>
    ''' Template for todays date
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <TemplateContainer(GetType(CalendarItem)), Browsable(False), Description("The content to be shown for today.")> _
    Public Property TodayTemplate() As ITemplate
        Get
            Return m_todayTemplate
        End Get
        Set(value As ITemplate)
            m_todayTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' Style to be applied to todays date
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <NotifyParentProperty(True), _
    Category("Style"), Description("The style to be applied to today.")> _
   Public Overridable ReadOnly Property TodayStyle() As TableItemStyle
        Get
            If m_todayStyle Is Nothing Then
                m_todayStyle = New TableItemStyle()
                If Me.IsTrackingViewState Then
                    CType(m_todayStyle, IStateManager).TrackViewState()
                End If
            End If
            Return m_todayStyle
        End Get
    End Property

    ''' <summary>
    ''' Template for all of the days
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <TemplateContainer(GetType(CalendarItem)), Description("The content to be shown in each day."), Browsable(False)> _
    Public Property DayTemplate() As ITemplate
        Get
            Return m_dayTemplate
        End Get
        Set(value As ITemplate)
            m_dayTemplate = value
        End Set
    End Property


    ''' <summary>
    ''' Style to be applied to all days of the current month
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <NotifyParentProperty(True), _
    Category("Style"), Description("The style to be applied to all days.")> _
   Public Overridable ReadOnly Property DayStyle() As TableItemStyle
        Get
            If m_dayStyle Is Nothing Then
                m_dayStyle = New TableItemStyle()
                If Me.IsTrackingViewState Then
                    CType(m_dayStyle, IStateManager).TrackViewState()
                End If
            End If
            Return m_dayStyle
        End Get
    End Property


    ''' <summary>
    ''' Template for the header 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <Browsable(False), _
     TemplateContainer(GetType(CalendarItem)), _
     Description("The content to be shown in the header.")> _
    Public Property HeaderTemplate() As ITemplate
        Get
            Return m_headerTemplate
        End Get
        Set(value As ITemplate)
            m_headerTemplate = value
        End Set
    End Property


    ''' <summary>
    ''' Style to be applied to the header
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <NotifyParentProperty(True), _
    Category("Style"), Description("The style to be applied to the header.")> _
   Public Overridable ReadOnly Property HeaderStyle() As TableItemStyle
        Get
            If m_headerStyle Is Nothing Then
                m_headerStyle = New TableItemStyle()
                If Me.IsTrackingViewState Then
                    CType(m_headerStyle, IStateManager).TrackViewState()
                End If
            End If
            Return m_headerStyle
        End Get
    End Property


    ''' <summary>
    ''' Template for all of the days of the week (Mon .. Sun)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <TemplateContainer(GetType(CalendarItem)), _
    Browsable(False), _
    Description("The content to be shown in the day of the week header.")> _
    Public Property DOWTemplate() As ITemplate
        Get
            Return m_dowTemplate
        End Get
        Set(value As ITemplate)
            m_dowTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' Style to be applied to the day of the week header
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <NotifyParentProperty(True), _
    Category("Style"), Description("The style to be applied to day of the week header.")> _
   Public Overridable ReadOnly Property DowStyle() As TableItemStyle
        Get
            If m_dowStyle Is Nothing Then
                m_dowStyle = New TableItemStyle()
                If Me.IsTrackingViewState Then
                    CType(m_dowStyle, IStateManager).TrackViewState()
                End If
            End If
            Return m_dowStyle
        End Get
    End Property


    ''' <summary>
    ''' Template for all of the days of the next or previous month
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <TemplateContainer(GetType(CalendarItem)), _
    Browsable(False), _
    Description("The content to be shown in each day.")> _
    Public Property OutOfMonthTemplate() As ITemplate
        Get
            Return m_outdayTemplate
        End Get
        Set(value As ITemplate)
            m_outdayTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' Style to be applied to all days of the next or previous month
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <NotifyParentProperty(True), _
    Category("Style"), Description("The style to be applied to day of the week header.")> _
    Public Overridable ReadOnly Property OutOfMonthStyle() As TableItemStyle
        Get
            If m_outdayStyle Is Nothing Then
                m_outdayStyle = New TableItemStyle()
                If Me.IsTrackingViewState Then
                    CType(m_outdayStyle, IStateManager).TrackViewState()
                End If
            End If
            Return m_outdayStyle
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Forces the construction of child controls
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnDataBinding(e As EventArgs)
        ' Discards the grid and rebuilds it from the current CalendarDate before the base raises
        ' DataBinding, so bindings run against the new items. Without Clear the old table would
        ' stay next to the new one.
        Controls.Clear()
        ChildControlsCreated = False
        EnsureChildControls()
        MyBase.OnDataBinding(e)
    End Sub


    ''' <summary>
    ''' Called for the instantiation of the templates used by this control
    ''' </summary>
    ''' <param name="cell"></param>
    ''' <param name="PrimaryTempl"></param>
    ''' <param name="SecondaryTempl"></param>
    ''' <param name="PrimaryStyle"></param>
    ''' <param name="SecondaryStyle"></param>
    ''' <param name="d"></param>
    ''' <param name="msg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BuildTemplatedControl(cell As TableCell, PrimaryTempl As ITemplate, SecondaryTempl As ITemplate, PrimaryStyle As Style, SecondaryStyle As Style, d As DateTime, msg As String) As Control
        ' Fills one cell. The primary template wins over the secondary one; with neither, msg is
        ' shown as literal text. Styles are chosen the same way but independently, so a cell can
        ' use one template together with the other style.
        Dim c As Control
        Dim t As ITemplate


        ' Get the template used to display this item.
        If Not PrimaryTempl Is Nothing Then
            t = PrimaryTempl
        Else : t = SecondaryTempl
        End If

        If Not t Is Nothing Then
            ' Each template instance gets its own CalendarItem carrying the date and text that
            ' binding expressions read.
            Dim item As New CalendarItem(d, msg)
            t.InstantiateIn(item)
            c = item

            ' If the item has a prerender add it
            AddHandler c.PreRender, AddressOf Me.PreRenderChild

        Else  ' Otherwise just render a literal.
            c = New LiteralControl(msg)
        End If

        ' Add the new control to the cell.
        cell.Controls.Add(c)

        ' Cells are rebuilt every time CreateChildControls runs, so their view state is not kept.
        cell.EnableViewState = False


        ' Apply either the primary or secondary style.
        If Not PrimaryStyle Is Nothing Then
            cell.MergeStyle(PrimaryStyle)
        ElseIf SecondaryStyle IsNot Nothing Then
            cell.MergeStyle(SecondaryStyle)
        End If

        Return c
    End Function


    ''' <summary>
    ''' Called when the user clicks the "one month back" button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub PrevMonth_Click(sender As Object, e As EventArgs) Handles m_prevmonth.Click
        ' AddMonths clamps to the last valid day: from the 31st into a 30-day month it lands on
        ' the 30th. The grid already built is not redrawn here; OnDataBinding rebuilds it.
        CalendarDate = CalendarDate.AddMonths(-1)
        Dim epp As New EventArgs
        RaiseEvent DateChanged(Me, epp)
    End Sub

    ''' <summary>
    ''' Called when the user clicks the "one month forward" button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub NextMonth_Click(sender As Object, e As EventArgs) Handles m_nextmonth.Click
        ' Clamps the same way as PrevMonth_Click.
        CalendarDate = CalendarDate.AddMonths(1)
        Dim epp As New EventArgs
        RaiseEvent DateChanged(Me, epp)
    End Sub

    ''' <summary>
    ''' Creates the child controls and sets the date to the first of the month.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub CreateChildControls()

        ' Walks back from the shown date to the Sunday that starts the first displayed week.
        Dim d As DateTime = m_date

        ' Moves to the first of the month: on day 17 this subtracts 16 days.
        d = d.AddDays(-d.Day + 1)
        ' DayOfWeek counts Sunday as 0, so this steps back to the Sunday on or before the first.
        ' If the first is a Wednesday (3), the grid starts three days earlier. d keeps any time of
        ' day that m_date has.
        d = d.AddDays(-d.DayOfWeek)

        Dim t As New Table

        Controls.Add(t)

        If Not (m_calStyle Is Nothing) Then
            t.MergeStyle(m_calStyle)
        End If

        ' Create the table header.
        Dim tr As New TableRow()
        t.Rows.Add(tr)

        Dim cell As New TableCell()
        tr.Cells.Add(cell)

        ' The header spans all seven day columns and holds a nested three-cell table: previous
        ' link, title, next link.
        cell.ColumnSpan = 7
        Dim et As New Table()

        Dim r1 As New TableRow()
        et.Width = Unit.Percentage(100)

        et.Rows.Add(r1)
        Dim ec As TableCell

        ec = New TableCell()
        ec.HorizontalAlign = HorizontalAlign.Left

        m_prevmonth = New LinkButton
        m_prevmonth.Text = "<<"
        ' The tooltips name the target month in the current culture's month format.
        m_prevmonth.ToolTip = m_date.AddMonths(-1).ToString("MMMM yyyy")
        ec.Controls.Add(m_prevmonth)

        r1.Cells.Add(ec)


        ec = New TableCell()
        r1.Cells.Add(ec)
        ec.HorizontalAlign = HorizontalAlign.Center
        ' The header has no fallback template, so without HeaderTemplate the month and year are
        ' shown as literal text.
        BuildTemplatedControl(ec, m_headerTemplate, Nothing, _
               m_headerStyle, Nothing, m_date, m_date.ToString("MMMM yyyy"))


        ec = New TableCell()
        r1.Cells.Add(ec)
        ec.HorizontalAlign = HorizontalAlign.Right

        m_nextmonth = New LinkButton
        m_nextmonth.Text = ">>"
        m_nextmonth.ToolTip = m_date.AddMonths(1).ToString("MMMM yyyy")
        ec.Controls.Add(m_nextmonth)

        cell.Controls.Add(et)

        tr = New TableRow()
        t.Rows.Add(tr)

        ' Day-name row. d is a Sunday, so offsets 0 to 6 give Sunday through Saturday, abbreviated
        ' in the current culture. Without a DOW template or style, DayTemplate and DayStyle are
        ' used.
        Dim dow As DayOfWeek = DayOfWeek.Sunday

        Do While dow <= DayOfWeek.Saturday
            cell = New TableCell()
            tr.Cells.Add(cell)

            ' Seven columns at 14% each fill 98% of the width.
            cell.Style.Add("width", "14%")

            BuildTemplatedControl(cell, m_dowTemplate, m_dayTemplate, m_dowStyle, _
                   m_dayStyle, Nothing, (d.AddDays(CInt(dow))).ToString("ddd"))

            dow = dow + 1

        Loop

        ' Create the body.
        Do While (d.Year < m_date.Year) Or ((d.Year = m_date.Year) And (d.Month <= m_date.Month))
            ' A new week row starts only while d has not passed the shown month, and this is
            ' tested at the start of each week. The last row is always completed with days of the
            ' next month, and no row starts inside the next month; a month ending on a Saturday
            ' gets no overflow days.
            tr = New TableRow()
            t.Rows.Add(tr)

            dow = DayOfWeek.Sunday

            Do While dow <= DayOfWeek.Saturday
                cell = New TableCell()
                tr.Cells.Add(cell)

                Dim t2 As ITemplate = Nothing
                Dim ts As Style = Nothing

                ' Priority is selected, then today, then out-of-month. The selected day is only
                ' treated specially when SelectedStyle is set, and then it gets no today or
                ' out-of-month template.
                If d = m_date And m_selectedStyle IsNot Nothing Then
                    ts = m_selectedStyle
                ElseIf d.Date = DateTime.Today Then
                    ts = m_todayStyle
                    t2 = m_todayTemplate
                ElseIf (d.Month <> m_date.Month) Then
                    t2 = m_outdayTemplate
                    ts = m_outdayStyle
                End If

                ' Weekend settings only fill what the checks above left empty, so today or an
                ' out-of-month day that falls on a weekend keeps its own template and style.
                If (dow = DayOfWeek.Saturday) Or (dow = DayOfWeek.Sunday) Then
                    If t2 Is Nothing Then
                        t2 = m_weekendTemplate
                    End If
                    If ts Is Nothing Then
                        ts = m_weekendStyle
                    End If
                End If

                ' Anything still Nothing falls back to DayTemplate and DayStyle.
                BuildTemplatedControl(cell, t2, m_dayTemplate, ts, m_dayStyle, d, CStr(d.Day))

                d = d.AddDays(1)
                dow = dow + 1
            Loop


        Loop


    End Sub

    ''' <summary>
    ''' Adds the class to the appropriate TD
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub PreRenderChild(sender As Object, e As EventArgs)
        ' The sender is always a CalendarItem that BuildTemplatedControl added directly to a
        ' TableCell, so both casts hold. This runs at PreRender, so a CssClass set during data
        ' binding is applied.
        Dim ci As CalendarItem = CType(sender, CalendarItem)
        If Not ci.CssClass Is Nothing Then
            Dim c As TableCell
            c = CType(ci.Parent, TableCell)
            c.Attributes.Add("class", ci.CssClass)
        End If
    End Sub

    ''' <summary>
    '''Saves the current date and other settings from the current view
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function SaveViewState() As Object

        Dim baseState As Object
        baseState = MyBase.SaveViewState

        Dim myState(2) As Object
        ' Slot 0 holds the base state and slot 1 the date. LoadViewState reads the same indexes,
        ' so both must change together. Styles are not part of this state.
        myState(0) = baseState
        myState(1) = m_date
        Return myState

    End Function

    ''' <summary>
    ''' Restores the setting pubished by SaveViewState
    ''' </summary>
    ''' <param name="savedState"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub LoadViewState(savedState As Object)

        ' Nothing arrives when no state was saved; the date then keeps its initial value.
        If (savedState IsNot Nothing) Then
            Dim myState() As Object
            myState = CType(savedState, Object())

            MyBase.LoadViewState(myState(0))

            ' Restored through the property, so DateChanged is not raised.
            CalendarDate = CType(myState(1), DateTime)

        End If

    End Sub

End Class
