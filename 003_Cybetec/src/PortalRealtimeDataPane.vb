' A web control that shows a live data feed in the page, or an editor for that feed's settings. In
' normal show mode it writes a sized message div, then an inline script that constructs a
' client-side RealTimePane object. That object is pointed at the contents URL of the pane item's
' "RealTimeData" sub-item and given timing options read from the item's settings. In any other
' show mode it builds a child PortalPane over that same sub-item instead. The admin buttons switch
' modes through OnShowGrid, which tears down and rebuilds the children, and ShowMode survives
' postbacks in the second slot of the view state array.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
<PortalPane.PortalPaneBlockType()> _
Public Class PortalRealtimeDataPane
    Inherits Control
    Implements IPortalItemControl
    Implements IPortalAdminableControl
    Implements IPortalAdminableControlWithButtons
    Implements IDataPane
    Implements ISubLayoutPane
  ''' <summary>
  ''' Assigned through PaneContext; almost every member dereferences it, so it must be set before
  ''' load, pre-render and render run.
  ''' </summary>
  Private m_context As PortalData.DataContext = Nothing
  ''' <summary>
  ''' Starts in SHOW_NORMAL, so a fresh pane renders the live feed rather than the editor.
  ''' </summary>
  Private m_showMode As ISubLayoutPane.ShowModeTypes = ISubLayoutPane.ShowModeTypes.SHOW_NORMAL

  Protected m_itemState As IDataPane.ItemStates = IDataPane.ItemStates.Normal
  Protected m_dataWriteable As Boolean = True
  Protected m_dataReadable As Boolean = True
  Private m_enabled = True

  ''' <summary>
  ''' Labels for the admin fields; GetAdminFieldList pairs each Realtime descriptor with the setting
  ''' key it edits.
  ''' </summary>
  Public Shared Realtime As FieldGroup = _
  New FieldGroup("Realtime", 100)
  Public Shared RealtimeSize As FieldSubGroup = _
  New FieldSubGroup(Realtime, "Size", 10)
  Public Shared RealtimeSizeWidth As FieldDescriptor = _
  New FieldDescriptor(RealtimeSize, "Width", 0)
  Public Shared RealtimeSizeHeight As FieldDescriptor = _
  New FieldDescriptor(RealtimeSize, "Height", 10)
  Public Shared RealtimeOptions As FieldSubGroup = _
   New FieldSubGroup(Realtime, "Options", 20)
  Public Shared RealtimeOptionsMaximumHistory As FieldDescriptor = _
  New FieldDescriptor(RealtimeOptions, "Maximum History", 10)
  Public Shared RealtimeOptionsDelay As FieldDescriptor = _
  New FieldDescriptor(RealtimeOptions, "Delay (ms)", 20)
  Public Shared RealtimeOptionsInitDelay As FieldDescriptor = _
  New FieldDescriptor(RealtimeOptions, "Initial Delay (ms)", 30)
  Public Shared RealtimeOptionsProgressSelector As FieldDescriptor = _
  New FieldDescriptor(RealtimeOptions, "Progress Selector Name", 40)

    ''' <summary>
    ''' Both scripts are registered only in normal mode, the only mode whose render emits the script
    ''' that uses them.
    ''' </summary>
    Protected Shared m_ajaxscript As New PortalScript.ClientScriptFile("PortalAjax", "~/Scripts/PortalAjax.js")
    Protected Shared m_script As New PortalScript.ClientScriptFile("PortalRealtimeDataPane", "~/Scripts/PortalRealtimeDataPane.js")

  Public Property PaneContext As PortalData.DataContext Implements IPortalControl.PaneContext
    Get
      Return m_context
    End Get
    Set(ByVal Value As PortalData.DataContext)
      m_context = Value
    End Set
  End Property

  ''' <summary>
  ''' The state is a two-slot array of base state and ShowMode; LoadViewState reads the same
  ''' indexes, so the two must change together.
  ''' </summary>
  Protected Overrides Function SaveViewState() As Object
    Dim objects(1) As Object
    objects(0) = MyBase.SaveViewState
    objects(1) = ShowMode
    Return objects
  End Function

  ''' <summary>
  ''' Expects the two-slot array written by SaveViewState and restores ShowMode before handing the
  ''' base state back.
  ''' </summary>
  Protected Overrides Sub LoadViewState(ByVal savedState As Object)
    Dim objects() As Object = CType(savedState, Object())
    ShowMode = CType(objects(1), ISubLayoutPane.ShowModeTypes)
    MyBase.LoadViewState(objects(0))
  End Sub

  Public Property ShowMode() As ISubLayoutPane.ShowModeTypes Implements ISubLayoutPane.ShowMode
    Get
      Return m_showMode
    End Get
    Set(ByVal Value As ISubLayoutPane.ShowModeTypes)
      m_showMode = Value
    End Set
  End Property
  ''' <summary>
  ''' Wired by AdminButtons. Layout and detail modes also highlight the enclosing pane. An unknown
  ''' command name leaves the mode unchanged but still rebuilds. Resetting ChildControlsCreated
  ''' makes EnsureChildControls rerun CreateChildControls at once, so the children match the new
  ''' mode in this same request.
  ''' </summary>
  Private Sub OnShowGrid(ByVal sender As Object, ByVal e As PortalActionButtonClickEventArgs)
    Select Case e.CommandName
      Case "SHOW_NORMAL"
        ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_NORMAL
      Case "SHOW_LAYOUT"
        ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_LAYOUT
        PortalPane.GetPortalPane(Me).Highlight()
      Case "SHOW_DETAIL"
        ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL
        PortalPane.GetPortalPane(Me).Highlight()
    End Select
    PortalHelper.DisposeOfControls(Me)
    Me.ChildControlsCreated = False
    Me.EnsureChildControls()
  End Sub

  ''' <summary>
  ''' The six keys added here are the ones renderedArea and scriptStart read back. The common data
  ''' pane fields from IDataPaneHelper are appended after them.
  ''' </summary>
  Public ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As System.Collections.ArrayList Implements IPortalAdminableControl.GetAdminFieldList
    Get
      Dim retVal As ArrayList = New ArrayList
      retVal.Add(New PortalField(context.Item, "WindowWidth", RealtimeSizeWidth, 10, False, False))
      retVal.Add(New PortalField(context.Item, "WindowHeight", RealtimeSizeHeight, 10, False, False))
      retVal.Add(New PortalFieldInteger(context.Item, "MaxHistory", RealtimeOptionsMaximumHistory, 3, False, False))
      retVal.Add(New PortalFieldInteger(context.Item, "Delay", RealtimeOptionsDelay, 5, False, False))
      retVal.Add(New PortalFieldInteger(context.Item, "InitDelay", RealtimeOptionsInitDelay, 5, False, False))
      retVal.Add(New PortalFieldSelectorChoice(context.Item, "ProgressSelector", RealtimeOptionsProgressSelector, context, False))

      IDataPaneHelper.GetAdminFieldList(retVal, context.Item, context, False, False)
      Return retVal
    End Get
  End Property


  ''' <summary>
  ''' SHOW_ALL asks for buttons for every show mode; each click arrives at OnShowGrid.
  ''' </summary>
  Public ReadOnly Property AdminButtons(ByVal context As PortalData.DataContext) As System.Collections.IList Implements IPortalAdminableControlWithButtons.AdminButtons
    Get
      Dim arr As New ArrayList()
      PortalLayoutPane.AddShowModeAdminButtons(arr, Me.PaneContext, ShowMode, AddressOf OnShowGrid, ISubLayoutPane.ShowModeTypes.SHOW_ALL)
      Return arr
    End Get
  End Property
  Public Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
    Return False
  End Function

#Region "IDataPane implementation"
  ''' <summary>
  ''' Kept in the pane item's settings under "DataField" rather than in a field, so it persists with
  ''' the item.
  ''' </summary>
  Public Property DataField() As String Implements IDataPane.DataField
    Get
      Return Me.PaneContext.Item.Value("DataField")
    End Get
    Set(ByVal Value As String)
      Me.PaneContext.Item.ItemSettings.SetSetting("DataField", Value)
    End Set
  End Property
  ''' <summary>
  ''' The pane holds no value of its own: Value, MinValue and MaxValue return Nothing and discard
  ''' assignments, and ValueExists reports False to match.
  ''' </summary>
  Public Property Value() As Object Implements IDataPane.Value
    Get
      Return Nothing
    End Get
    Set(ByVal Value As Object)
    End Set
  End Property
  Public ReadOnly Property ValueExists() As Boolean Implements IDataPane.ValueExists
    Get
      Return False
    End Get
  End Property
  Public Property MinValue() As Object Implements IDataPane.MinValue
    Get
      Return Nothing
    End Get
    Set(ByVal Value As Object)
    End Set
  End Property
  Public Property MaxValue() As Object Implements IDataPane.MaxValue
    Get
      Return Nothing
    End Get
    Set(ByVal Value As Object)
    End Set
  End Property
  ''' <summary>
  ''' Delegated to IDataPaneHelper against the pane item, so the hidden state lives with the item.
  ''' </summary>
  Public Property Hide() As IDataPane.ItemStates Implements IDataPane.Hide
    Get
      Return IDataPaneHelper.Hide(Me.PaneContext.Item)
    End Get
    Set(ByVal Value As IDataPane.ItemStates)
      IDataPaneHelper.Hide(Me.PaneContext.Item) = Value
    End Set
  End Property
  Public Property ItemState() As IDataPane.ItemStates Implements IDataPane.ItemState
    Get
      Return m_itemState
    End Get
    Set(ByVal value As IDataPane.ItemStates)
      m_itemState = value
    End Set
  End Property
  Public Property DataWriteable() As Boolean Implements IDataPane.DataWriteable
    Get
      Return m_dataWriteable
    End Get
    Set(ByVal Value As Boolean)
      m_dataWriteable = Value
    End Set
  End Property
  Public Property DataReadable() As Boolean Implements IDataPane.DataReadable
    Get
      Return m_dataReadable
    End Get
    Set(ByVal Value As Boolean)
      m_dataReadable = Value
    End Set
  End Property
  Public Property Enabled() As Boolean Implements IDataPane.Enabled
    Get
      Return m_enabled
    End Get
    Set(ByVal Value As Boolean)
      m_enabled = Value
    End Set
  End Property
  Public Sub DataBindToDefault() Implements IDataPane.DataBindToDefault
  End Sub
  Public Event Command(ByVal sender As Object, ByVal args As ICommandPane.CommandEventArgs) Implements ICommandPane.Command
  ''' <summary>
  ''' Does nothing without a context. Otherwise local subscribers hear the command first, then it is
  ''' forwarded to the data item when that item implements IPortalCommandItem.
  ''' </summary>
  Public Overridable Sub OnCommand(ByVal args As ICommandPane.CommandEventArgs) Implements ICommandPane.OnCommand
    Dim context As PortalData.DataContext = PaneContext
    If context Is Nothing Then Return
    RaiseEvent Command(Me, args)
    If TypeOf context.DataItem Is IPortalCommandItem Then
      DirectCast(context.DataItem, IPortalCommandItem).RaiseCommand(args)
    End If
  End Sub

  Public Event Change(ByVal sender As Object, ByVal args As System.EventArgs) Implements IDataPane.Change
  ''' <summary>
  ''' Whatever sender and args arrive, Change is raised with this pane as sender and empty args.
  ''' </summary>
  Public Overridable Sub OnChange(ByVal sender As Object, ByVal e As System.EventArgs) Implements IDataPane.OnChange
    Dim context As PortalData.DataContext = PaneContext
    If context Is Nothing Then Return
    RaiseEvent Change(Me, EventArgs.Empty)
  End Sub
  ''' <summary>
  ''' Always reports "text"; assignments are ignored.
  ''' </summary>
  Public Property DataType() As String Implements IDataPane.DataType
    Get
      Return "text"
    End Get
    Set(ByVal Value As String)
    End Set
  End Property
  ''' <summary>
  ''' Returns early when there is no context, item or data item, or when the request is only
  ''' validating.
  ''' </summary>
  Public Sub OnSaveRequest(ByVal sender As Object, ByVal e As IDataPane.SaveRequestArgs) Implements IDataPane.OnSaveRequest
    If PaneContext Is Nothing Then Return
    If PaneContext.Item Is Nothing Then Return
    If e.validating Then Return
    If PaneContext.DataItem Is Nothing Then Return
    Select Case DataField
      Case ""
      Case Else
    End Select
  End Sub
#End Region

  'handles the traditional "databind" phase of the page load
  Public Overrides Sub DataBind() Implements IDataPane.DataBind
  End Sub
  ''' <summary>
  ''' The item contents URL is resolved against the current request URL, so a relative result
  ''' becomes absolute. The arguments are client id, URL, progress selector, delay, initial delay,
  ''' max history, message area element and '__SELECTORS'. The fallbacks 2000, 200 and 1 are passed
  ''' to SafeCInt. For client id "ctl05" the script declares rtpctl05 and looks up ctl05MsgArea, the
  ''' id renderedArea gives its div.
  ''' </summary>
  Protected Function scriptStart() As String
    Dim ru As New Uri(Page.Request.Url, PaneContext.Site.BuildUrlToItemContents(Me.PaneContext, Me.RealtimeDataItem, IPortalSite.Format.Content))

    Return "<script language=javascript> " + vbCrLf + _
    " var rtp" + Me.ClientID + " = new RealTimePane('" + Me.ClientID + "'," + vbCrLf + _
    "   '" + ru.ToString + "', " + vbCrLf + _
    "   '" + PaneContext.Item.Value("ProgressSelector") + "'," + vbCrLf + _
    "   " + PortalHelper.SafeCInt(PaneContext.Item.Value("Delay"), 2000).ToString + "," + vbCrLf + _
    "   " + PortalHelper.SafeCInt(PaneContext.Item.Value("InitDelay"), 200).ToString + "," + vbCrLf + _
    "   " + PortalHelper.SafeCInt(PaneContext.Item.Value("MaxHistory"), 1).ToString + "," + vbCrLf + _
    "   paj_getElementByID('" + Me.ClientID + "MsgArea')," + vbCrLf + _
    "   '__SELECTORS' ); </script>" + vbCrLf

  End Function

  ''' <summary>
  ''' The same sub-item feeds the script URL in normal mode and the child editor in the other modes,
  ''' so edits there change what the feed reads.
  ''' </summary>
  Protected ReadOnly Property RealtimeDataItem() As IPortalItem
    Get
      Return PortalItemHelper.GetSubItem(PaneContext.Item, "RealTimeData", True, "Standard.PortalNewPane", Nothing)
    End Get
  End Property

  ''' <summary>
  ''' Children are built before base load runs, so a child pane created outside normal mode exists
  ''' when load-time processing reaches it.
  ''' </summary>
  Protected Overrides Sub OnLoad(ByVal args As System.EventArgs)
    Me.EnsureChildControls()
    MyBase.OnLoad(args)
  End Sub

  ''' <summary>
  ''' Clears any earlier children first, so a rebuild from OnShowGrid never stacks a second pane.
  ''' Only outside normal mode is a PortalPane added, over a new context for the sub-item that keeps
  ''' the parent's DataItem. In normal mode Render writes HTML directly and needs no children.
  ''' </summary>
  Protected Overrides Sub CreateChildControls()
    MyBase.CreateChildControls()
    PortalHelper.DisposeOfControls(Me)
    If ShowMode <> ISubLayoutPane.ShowModeTypes.SHOW_NORMAL Then
        Dim itm As IPortalItem = RealtimeDataItem
        Dim body As New PortalPane(Me, New PortalData.DataContext(Me.PaneContext, itm, PaneContext.DataItem, Nothing), Me.ShowMode, PortalFieldTypes.All)
        Me.Controls.Add(body)
    End If
  End Sub
  ''' <summary>
  ''' An empty width falls back to 100% and an empty height to 400px, and both go straight into the
  ''' style. For example, WindowWidth "600px" and an empty WindowHeight give
  ''' "width:600px;height:400px;overflow:auto;".
  ''' </summary>
  Protected Function renderedArea() As String
    Dim w As String = PaneContext.Item.Value("WindowWidth")
    Dim h As String = PaneContext.Item.Value("WindowHeight")
    If w = "" Then
      w = "100%"
    End If
    If h = "" Then
      h = "400px"
    End If
    Return "<div id=" + Me.ClientID + "MsgArea style=""width:" + w + ";height:" + h + ";overflow:auto;""></div>"
  End Function
  ''' <summary>
  ''' The scripts are registered here, before rendering, only when normal-mode output will need
  ''' them.
  ''' </summary>
  Protected Overrides Sub OnPreRender(ByVal args As System.EventArgs)
    Select Case ShowMode
      Case ISubLayoutPane.ShowModeTypes.SHOW_NORMAL
        PaneContext.Site.Scripts.Register(m_ajaxscript)
        PaneContext.Site.Scripts.Register(m_script)
      Case Else
    End Select
    MyBase.OnPreRender(args)
  End Sub
  ''' <summary>
  ''' The div is written before the script because the inline script looks up the message area by id
  ''' as it runs. In other modes the base render draws the child PortalPane.
  ''' </summary>
  Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
    Select Case ShowMode
      Case ISubLayoutPane.ShowModeTypes.SHOW_NORMAL
        writer.Write(renderedArea())
        writer.Write(scriptStart())
      Case Else
        MyBase.Render(writer)
    End Select
  End Sub


End Class
