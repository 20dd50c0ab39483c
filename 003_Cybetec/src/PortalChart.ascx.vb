Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PortalData
Imports System.Text

''' <summary>
''' User control that renders a chart as a single img tag. DataBind encodes the item's fixed values
''' and the bound list into a query string for PortalChart.aspx, and viewstate keeps the resulting
''' URL across postbacks.
''' </summary>
Friend Class PortalChart
    Inherits System.Web.UI.UserControl
    Implements IPortalItemControl
    Implements IPortalAdminableControl
    Implements IPortalListView

    Private m_context As DataContext
    Overridable Property PaneContext() As DataContext Implements IPortalItemControl.PaneContext
        Get
            Return Me.m_context
        End Get
        Set(ByVal Value As DataContext)
            ' The setter copies every chart setting out of the item into fields. GetAdminFieldList
            ' and DataBind read those fields, not the item, so the context must be set before
            ' either one runs.
            m_context = Value
            If (Not Value Is Nothing) Then
                ChartType = m_context.Item.Value("ChartType")
                ChartSubType = m_context.Item.Value("ChartSubType")
                ChartTitle = m_context.Item.Value("ChartTitle")
                ' Width and height default to 400 by 300 when the item has no numeric setting.
                ChartWidth = m_context.Item.ItemSettings.GetIntSetting("ChartWidth", 400)
                ChartHeight = m_context.Item.ItemSettings.GetIntSetting("ChartHeight", 300)
                ' A missing ChartValues yields Nothing. In VB, Nothing <> "" is False, so DataBind
                ' treats it like an empty string.
                ChartValues = m_context.Item.Value("ChartValues", Nothing)
                Options = m_context.Item.Value("Orientation")
                ChartDepth = m_context.Item.Value("ChartDepth")

                ' These are the names of the properties read from each bound item. Each defaults
                ' to a fixed name, such as "Value" for the numeric value and "Series" for
                ' grouping.
                m_valueFieldName = m_context.Item.Value("ValueFieldName", "Value")
                m_valueYFieldName = m_context.Item.Value("ValueYFieldName", "Y")
                m_seriesFieldName = m_context.Item.Value("SeriesFieldName", "Series")
                m_labelFieldName = m_context.Item.Value("LabelFieldName", "Label")
                m_colorFieldName = m_context.Item.Value("ColorFieldName", "Color")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Descriptors for the admin fields, grouped by FieldGroups, with the numeric argument given
    ''' per field. The data-value descriptors are chosen in GetAdminFieldList according to chart
    ''' type.
    ''' </summary>
    Public Shared ViewAppearanceChartType As New FieldDescriptor(FieldGroups.ViewAppearance, "Chart Type", 0)
    Public Shared ViewAppearanceChartSubType As New FieldDescriptor(FieldGroups.ViewAppearance, "Chart Sub Type", 10)
    Public Shared ViewAppearanceChartOrientation As New FieldDescriptor(FieldGroups.ViewAppearance, "Chart Orientation", 20)
    Public Shared ViewAppearanceChartTitle As New FieldDescriptor(FieldGroups.ViewAppearance, "Chart Title", 30)
    Public Shared ViewAppearanceChartWidth As New FieldDescriptor(FieldGroups.ViewAppearance, "Chart Width", 50)
    Public Shared ViewAppearanceChartHeight As New FieldDescriptor(FieldGroups.ViewAppearance, "Chart Height", 60)
    Public Shared ViewAppearanceChartDepth As New FieldDescriptor(FieldGroups.ViewAppearance, "Chart Depth", 40)
    Public Shared ViewDataChartValues As New FieldDescriptor(FieldGroups.DataValues, "Chart Fixed Values", 100)

    Public Shared DataValuesSeriesValues As New FieldDescriptor(FieldGroups.DataValues, "Series Values", 10)
    Public Shared DataValuesXValues As New FieldDescriptor(FieldGroups.DataValues, "X Values", 20)
    Public Shared DataValuesYValues As New FieldDescriptor(FieldGroups.DataValues, "Y Values", 30)
    Public Shared DataValuesHeightValues As New FieldDescriptor(FieldGroups.DataValues, "Height Values", 20)
    Public Shared DataValuesColorValues As New FieldDescriptor(FieldGroups.DataValues, "Color Values", 40)
    Public Shared DataValuesLabelsValues As New FieldDescriptor(FieldGroups.DataValues, "Label Values", 50)

    Public ReadOnly Property GetAdminFieldList(ByVal context As DataContext) As ArrayList Implements IPortalAdminableControl.GetAdminFieldList
        Get
            Dim fields As New ArrayList

            ' A non-adminable item gets an empty list.
            If context.Item.IsAdminable Then

                Dim ct As New PortalFieldChoice(context.Item, "ChartType", ViewAppearanceChartType, False, True)
                ct.AddItem("Pie", "pie", False)
                ct.AddItem("Bar", "bar", False)
                ct.AddItem("Line", "line", False)
                ct.AddItem("XY", "xy", False)
                ct.AutoValidate = True
                fields.Add(ct)

                Dim d3d As New PortalFieldChoice(context.Item, "ChartDepth", ViewAppearanceChartDepth, False, True)
                d3d.AddItem("Flat (0)", "0", False)
                d3d.AddItem("Slight (5)", "5", False)
                d3d.AddItem("Shallow (10)", "10", False)
                d3d.AddItem("Deep (30)", "30", False)
                d3d.AutoValidate = False
                fields.Add(d3d)

                fields.Add(New PortalField(context.Item, "ChartTitle", ViewAppearanceChartTitle, -1, False, False))
                fields.Add(New PortalField(context.Item, "ChartWidth", ViewAppearanceChartWidth, -1, False, False))
                fields.Add(New PortalField(context.Item, "ChartHeight", ViewAppearanceChartHeight, -1, False, False))
                fields.Add(New PortalField(context.Item, "ChartValues", ViewDataChartValues, -1, False, False))

                DataCollection.CreateFieldSettingChoice(fields, context.Item, "SeriesFieldName", DataValuesSeriesValues, context, False, False, True, False, True, True)

                ' The branch uses the ChartType captured when PaneContext was set, not a value
                ' read from the context argument. A type changed in the same edit only reshapes
                ' this list on a later call.
                If ChartType = "xy" Then
                    DataCollection.CreateFieldSettingChoice(fields, context.Item, "ValueFieldName", DataValuesXValues, context, False, False, True, False, True, True)
                    DataCollection.CreateFieldSettingChoice(fields, context.Item, "ValueYFieldName", DataValuesYValues, context, False, False, True, False, True, True)
                ElseIf (ChartType = "bar") Then
                    ' Bar and the remaining types reuse ValueFieldName but label it as height
                    ' values. Only xy adds a separate Y field.
                    DataCollection.CreateFieldSettingChoice(fields, context.Item, "ValueFieldName", DataValuesHeightValues, context, False, False, True, False, True, True)

                    Dim orient As New PortalFieldChoice(context.Item, "Orientation", ViewAppearanceChartOrientation, False, False)
                    orient.AddItem("Vertical", "v", False)
                    orient.AddItem("Horizontal", "h", False)
                    ' This writes "v" into the item itself, not just into the choice, so a bar
                    ' chart with no orientation gets a stored default.
                    If context.Item.Value("Orientation") = "" Then
                        context.Item.Value("Orientation") = "v"
                    End If
                    fields.Add(orient)

                    Dim st As New PortalFieldChoice(context.Item, "ChartSubType", ViewAppearanceChartSubType, False, False)
                    ' Side by Side is the empty value, so a blank ChartSubType in the URL means
                    ' side by side.
                    st.AddItem("Side by Side", "", False)
                    st.AddItem("Stacked", "stacked", False)
                    st.AutoValidate = True
                    fields.Add(st)
                Else
                    DataCollection.CreateFieldSettingChoice(fields, context.Item, "ValueFieldName", DataValuesHeightValues, context, False, False, True, False, True, True)
                End If

                DataCollection.CreateFieldSettingChoice(fields, context.Item, "LabelFieldName", DataValuesLabelsValues, context, False, False, True, False, True, True)
                DataCollection.CreateFieldSettingChoice(fields, context.Item, "ColorFieldName", DataValuesColorValues, context, False, False, True, False, True, True)
            End If

            Return fields
        End Get
    End Property
    Public Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
        ' Always reports no change, whatever the admin fields did.
        Return False
    End Function

    ''' <summary>
    ''' Private, so handlers can attach only through ICommandPane.Command. It is raised by
    ''' OnCommand.
    ''' </summary>
    Private Event ItemCommand As ICommandPane.CommandEventHandler Implements ICommandPane.Command

    Public Property Collection() As System.Collections.IList Implements IPortalListView.Collection
        Get
            Return m_collection
        End Get
        Set(ByVal Value As System.Collections.IList)
            m_collection = Value
        End Set
    End Property
    Public Property HighlightedItem() As IPortalItem Implements IPortalListView.HighlightedItem
        Get
            Return m_highlightedItem
        End Get
        Set(ByVal Value As IPortalItem)
            m_highlightedItem = Value
        End Set
    End Property
    Public Property EditingItem() As IPortalItem Implements IPortalListView.EditingItem
        Get
            ' No item is ever in edit mode. The setter discards its value.
            Return Nothing
        End Get
        Set(ByVal Value As IPortalItem)
        End Set
    End Property
    Public Property Enabled() As Boolean Implements IPortalListView.Enabled
        Get
            Return m_enabled
        End Get
        Set(ByVal Value As Boolean)
            m_enabled = Value
        End Set
    End Property
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private m_collection As IList
    Private m_highlightedItem As IPortalItem
    Protected m_enabled As Boolean = True
    Private m_chartType, m_options, m_depth, m_chartSubType, m_chartTitle As String, m_chartWidth, m_chartHeight As Integer, m_chartValues As String
    Private m_valueFieldName, m_valueYFieldName, m_seriesFieldName, m_labelFieldName, m_colorFieldName As String
    ''' <summary>
    ''' These three are set only by DataBind and survive postbacks through SaveViewState and
    ''' LoadViewState. Render reads them.
    ''' </summary>
    Private m_imageurl As String
    Private m_width, m_height As Integer

    Public Property ChartType() As String
        Get
            Return m_chartType
        End Get
        Set(ByVal Value As String)
            m_chartType = Value
        End Set
    End Property
    Public Property Options() As String
        Get
            Return m_options
        End Get
        Set(ByVal Value As String)
            m_options = Value
        End Set
    End Property
    Public Property ChartDepth() As String
        Get
            Return m_depth
        End Get
        Set(ByVal Value As String)
            m_depth = Value
        End Set
    End Property
    Public Property ChartSubType() As String
        Get
            Return m_chartSubType
        End Get
        Set(ByVal Value As String)
            m_chartSubType = Value
        End Set
    End Property
    Public Property ChartTitle() As String
        Get
            Return m_chartTitle
        End Get
        Set(ByVal Value As String)
            m_chartTitle = Value
        End Set
    End Property
    Public Property ChartWidth() As Integer
        Get
            Return m_chartWidth
        End Get
        Set(ByVal Value As Integer)
            m_chartWidth = Value
        End Set
    End Property
    Public Property ChartHeight() As Integer
        Get
            Return m_chartHeight
        End Get
        Set(ByVal Value As Integer)
            m_chartHeight = Value
        End Set
    End Property
    Public Property ChartValues() As String
        Get
            Return m_chartValues
        End Get
        Set(ByVal Value As String)
            m_chartValues = Value
        End Set
    End Property

    ''' <summary>
    ''' With no As clause these properties are typed Object, though they return the strings captured
    ''' in PaneContext.
    ''' </summary>
    Public ReadOnly Property ValueFieldName()
        Get
            Return m_valueFieldName
        End Get
    End Property
    Public ReadOnly Property ValueYFieldName()
        Get
            Return m_valueYFieldName
        End Get
    End Property
    Public ReadOnly Property SeriesFieldName()
        Get
            Return m_seriesFieldName
        End Get
    End Property
    Public ReadOnly Property LabelFieldName()
        Get
            Return m_labelFieldName
        End Get
    End Property
    Public ReadOnly Property ColorFieldName()
        Get
            Return m_colorFieldName
        End Get
    End Property

    Public Overrides Sub DataBind() Implements IPortalListView.DataBind
        ' Query-string fragments accumulate here. Fixed entries come first, then per-item data,
        ' then per-series counts. count ends as the longest run of values in any series.
        Dim buf As New StringBuilder

        '----BUILD FIXED ENTRIES
        Dim count As Integer = 0
        If ChartValues <> "" Then
            ' Entries are separated by ";" and their parts by ",", in the order value, label,
            ' color, y. For example, "10,Apples,red;20,Pears" gives
            ' &n_0_0=10&l_0_0=Apples&c_0_0=red&n_0_1=20&l_0_1=Pears and leaves count at 2. Blank
            ' entries are skipped without using an index.
            Dim a() = ChartValues.Split(";")
            For Each obj As String In a
                If obj <> "" Then
                    Dim p() As String = obj.Split(",")

                    ' Fixed entries are always written under series index 0. Only label and color
                    ' are URL-encoded; the value and y parts go in as typed.
                    buf.Append("&n_0_") : buf.Append(count.ToString()) : buf.Append("=") : buf.Append(p(0))
                    If p.Length > 1 Then
                        buf.Append("&l_0_") : buf.Append(count.ToString()) : buf.Append("=") : buf.Append(Web.HttpUtility.UrlEncode(p(1)))
                        If p.Length > 2 Then
                            buf.Append("&c_0_") : buf.Append(count.ToString()) : buf.Append("=") : buf.Append(Web.HttpUtility.UrlEncode(p(2)))
                            If p.Length > 3 Then
                                buf.Append("&y_0_") : buf.Append(count.ToString()) : buf.Append("=") : buf.Append(p(3))
                            End If
                        End If
                    End If
                    count += 1
                End If
            Next
        End If

        Dim series As New Hashtable
        ' Series data is built only when a list is bound and a value field name is set. Otherwise
        ' only fixed entries can reach the URL.
        If (Not m_collection Is Nothing) And (m_valueFieldName <> "") Then
            '----BUILD SERIES
            For Each pi As IPortalItem In m_collection
                Dim seriesName As String = ""
                If m_seriesFieldName <> "" Then seriesName = pi.Value(m_seriesFieldName, "")
                ' An item with no series value, or a control with no series field, falls into
                ' "Series1".
                If seriesName = "" Then seriesName = "Series1"

                '----Append series entry if necessary
                Dim e As _SeriesEntry = series(seriesName)
                If e Is Nothing Then
                    e = New _SeriesEntry
                    ' The id is the series count before the add, so series are numbered 0, 1, 2 in
                    ' order of first appearance. The id is stored in a String field. For series A,
                    ' B, A the items get indexes 0_0, 1_0 and 0_1, and the series labels are
                    ' emitted as &l_0=A and &l_1=B.
                    e.m_id = series.Count
                    e.m_name = seriesName
                    series.Add(seriesName, e)

                    buf.Append("&l_")
                    buf.Append(e.m_id.ToString())
                    buf.Append("=")
                    buf.Append(Web.HttpUtility.UrlEncode(seriesName))
                End If

                ' idx carries the trailing "=" so each parameter name below only needs its prefix
                ' before it.
                Dim idx As String = e.m_id & "_" & e.m_itemCount & "="

                '----Add data
                buf.Append("&n_")
                buf.Append(idx)
                ' The value is read as a numeric item setting with 0 as the fallback. Label, color
                ' and y are read with pi.Value instead.
                buf.Append(pi.ItemSettings.GetNumericSetting(m_valueFieldName, 0).ToString())

                If m_labelFieldName <> "" Then
                    buf.Append("&l_") : buf.Append(idx)
                    buf.Append(Web.HttpUtility.UrlEncode(pi.Value(m_labelFieldName, "")))
                End If

                If m_colorFieldName <> "" Then
                    buf.Append("&c_") : buf.Append(idx)
                    buf.Append(Web.HttpUtility.UrlEncode(pi.Value(m_colorFieldName, "")))
                End If

                If m_valueYFieldName <> "" Then
                    buf.Append("&y_") : buf.Append(idx)
                    ' Y values are appended without URL encoding, unlike labels and colors.
                    buf.Append(pi.Value(m_valueYFieldName, ""))
                End If

                ' The match is by reference. The highlighted item adds &ss_ followed by its series
                ' id, with no "=", plus &sn= with its position in that series.
                If pi Is HighlightedItem Then
                    buf.Append("&ss_") : buf.Append(e.m_id.ToString())
                    buf.Append("&sn=") : buf.Append(e.m_itemCount)
                End If

                ' The count is incremented after idx is built, so the first item of each series
                ' has index 0.
                e.m_itemCount = e.m_itemCount + 1
            Next

            ' Each series id is written with its item count. Hashtable order is not fixed, but
            ' each parameter names its own id, so order does not matter. count becomes the larger
            ' of the fixed-entry count and the longest series.
            For Each s As _SeriesEntry In series.Values
                buf.Append("&xc_") : buf.Append(s.m_id.ToString()) : buf.Append("=") : buf.Append(s.m_itemCount)
                If s.m_itemCount > count Then count = s.m_itemCount
            Next
        End If

        '----Create the URL
        If count > 0 Then
            ' yc counts only series built from the list, so a chart with only fixed values sends
            ' yc=0. Only the title is URL-encoded among the chart settings.
            m_imageurl = "PortalChart.aspx?t=" & ChartType & _
                "&st=" & ChartSubType & "&to=" & Options & _
                "&d3d=" & ChartDepth & _
                "&ct=" & Web.HttpUtility.UrlEncode(ChartTitle) & _
                "&w=" & ChartWidth & _
                "&h=" & ChartHeight & _
                "&xc=" & count & "&yc=" & series.Count & buf.ToString()

            m_width = ChartWidth
            m_height = ChartHeight
        End If
    End Sub
    Protected Overrides Function SaveViewState() As Object
        ' Slot layout is base state, URL, height, width. LoadViewState reads the same positions,
        ' so the two methods must change together.
        Dim app(3) As Object
        app(0) = MyBase.SaveViewState
        app(1) = m_imageurl
        app(2) = m_height
        app(3) = m_width
        Return app
    End Function
    Protected Overrides Sub LoadViewState(ByVal viewstate As Object)
        If Not viewstate Is Nothing Then
            MyBase.LoadViewState(viewstate(0))
            m_imageurl = viewstate(1)
            m_height = viewstate(2)
            m_width = viewstate(3)
        End If
    End Sub


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' The img is sized from the values captured by DataBind or restored from viewstate, and the
    ''' chart URL is prefixed with "Controls/".
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        writer.AddStyleAttribute("width", m_width.ToString() & "px")
        writer.AddStyleAttribute("height", m_height.ToString() & "px")
        ' For browsers matched by IsIE55Or6, src is a spacer image. The chart loads through the
        ' AlphaImageLoader filter, stretched to the box by sizingMethod scale.
        If PortalHelper.IsIE55Or6(Request) Then
            writer.AddAttribute("src", "Images/spacer.gif")
            writer.AddStyleAttribute("filter", "progid:DXImageTransform.Microsoft.AlphaImageLoader(src='Controls/" & m_imageurl & "', sizingMethod='scale')")
        Else
            writer.AddAttribute("src", "Controls/" & m_imageurl)
        End If
        writer.RenderBeginTag(HtmlTextWriterTag.Img)
        writer.RenderEndTag()
    End Sub

    Public Sub OnCommand(ByVal e As ICommandPane.CommandEventArgs) Implements ICommandPane.OnCommand
        ' Forwards the command to whatever is attached through ICommandPane.Command, with this
        ' control as sender.
        RaiseEvent ItemCommand(Me, e)
    End Sub

    ''' <summary>
    ''' One per distinct series name in a DataBind pass. m_itemCount supplies the next item index
    ''' and, at the end, the &amp;xc_ count for that series.
    ''' </summary>
    Private Class _SeriesEntry
        Public m_name, m_id As String, m_itemCount As Integer
    End Class
End Class
