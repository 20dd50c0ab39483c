Imports System
Imports System.Collections
Imports System.Collections.Specialized
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Web.Mail
Imports System.IO

Partial Public Class PortalTSPane
    Inherits System.Web.UI.UserControl
    Implements IPortalItemControl, IPortalAdminableControl, IPostBackDataHandler

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        ' Required by the Web Form Designer.
        '
        InitializeComponent()
    End Sub

    '<---- Manually Added Code ---->
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' True only on the first request for this pane, because the marker is written just below
        ' and comes back through view state on each postback.
        m_firstTime = (me.ViewState("Repost") Is Nothing)

        me.ViewState("Repost") = True
    End Sub
    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

    End Sub

#Region " IPortalItemControl Members "

    Private m_context As PortalData.DataContext
    Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    Private m_firstTime As Boolean = False
    Public ReadOnly Property PaneFirstTime() As Boolean
        Get
            Return m_firstTime
        End Get
    End Property

    ''' <summary>
    ''' TSServer is evaluated as a scripted value and may hold "host:port". For "ts1:3390" this
    ''' returns "ts1". A value with no colon is returned unchanged.
    ''' </summary>
    Public ReadOnly Property PaneServer() As String
        Get

            Dim server As String = PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("TSServer"), PaneContext)

            Dim pos As Integer = server.IndexOf(":"c)

            If pos >= 0 Then
                server = server.Substring(0, pos)
            End If

            Return server
        End Get
    End Property

    ''' <summary>
    ''' "ts1:3390" gives 3390. With no colon the standard Remote Desktop port 3389 is used. Text
    ''' after the colon that is not a whole number, such as "ts1:", makes Integer.Parse throw a
    ''' FormatException.
    ''' </summary>
    Public ReadOnly Property PaneServerPort() As Integer
        Get

            Dim server As String = PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("TSServer"), PaneContext)

            Dim pos As Integer = server.IndexOf(":"c)

            If pos >= 0 Then
                Return Integer.Parse(server.Substring(pos + 1))
            End If

            Return 3389
        End Get
    End Property

    Public ReadOnly Property PaneUserName() As String
        Get
            Return PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("TSUserName"), PaneContext)
        End Get
    End Property

    Public ReadOnly Property PanePassword() As String
        Get
            Return PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("TSPassword"), PaneContext)
        End Get
    End Property

    Public ReadOnly Property PaneDomain() As String
        Get
            Return PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("TSDomain"), PaneContext)
        End Get
    End Property

    Public ReadOnly Property PaneStartProgram() As String
        Get
            Return PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("TSProgram"), PaneContext)
        End Get
    End Property

    Public ReadOnly Property PaneWorkDir() As String
        Get
            Return PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("TSWorkDir"), PaneContext)
        End Get
    End Property

    Public ReadOnly Property PaneFullscreen() As String
        Get
            Return PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("TSFullscreen"), PaneContext)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other settings, TSResolution is read raw rather than scripted. It is passed with
    ''' 3 as the fallback, and in the admin choice list 3 means "800 x 600".
    ''' </summary>
    Public ReadOnly Property PaneResolution() As Integer
        Get
            Return PortalHelper.SafeCInt(PaneContext.Item.Value("TSResolution"), 3)
        End Get
    End Property

    ''' <summary>
    ''' Filled from the posted companion field during RaisePostDataChangedEvent. Its being non-empty
    ''' is what separates a failed connection from a normal disconnect.
    ''' </summary>
    Public Property ErrorMsg() As String
        Get
            Return CStr(m_errormsg)
        End Get
        Set(ByVal Value As String)
            m_errormsg = Value
        End Set
    End Property
    Private m_errormsg As Object

#End Region

    ''' <summary>
    ''' Shared fields are created once and used by every instance of the pane, so they must not hold
    ''' any per-request state.
    ''' </summary>
    Private Shared m_disconnectAction As New PortalAction("Disconnect", New FieldSubGroup(FieldGroups.Action, "Disconnect", 100))
    Private Shared m_connectFailedAction As New PortalAction("ConnectFailed", New FieldSubGroup(FieldGroups.Action, "Connect Failed", 100))
    Private Shared m_loadingFailedAction As New PortalAction("LoadingFailed", New FieldSubGroup(FieldGroups.Action, "Loading Failed", 100))

    Private Shared TerminalServer As New FieldGroup("Terminal Server", 100)

    Private Shared TerminalServerServer As New FieldSubGroup(TerminalServer, "Server", 100)
    Private Shared TerminalServerServerDomain As New FieldDescriptor(TerminalServerServer, "Domain", 100)
    Private Shared TerminalServerServerHostname As New FieldDescriptor(TerminalServerServer, "Hostname", 100)
    Private Shared TerminalServerLogin As New FieldSubGroup(TerminalServer, "Login", 100)
    Private Shared TerminalServerLoginUserName As New FieldDescriptor(TerminalServerLogin, "User Name", 100)
    Private Shared TerminalServerLoginPassword As New FieldDescriptor(TerminalServerLogin, "Password", 100)
    Private Shared TerminalServerStartup As New FieldSubGroup(TerminalServer, "Start-up", 100)
    Private Shared TerminalServerStartupProgram As New FieldDescriptor(TerminalServerStartup, "Command", 100)
    Private Shared TerminalServerStartupDirectory As New FieldDescriptor(TerminalServerStartup, "Working Directory", 100)
    Private Shared TerminalServerDisplay As New FieldSubGroup(TerminalServer, "Display", 100)
    Private Shared TerminalServerDisplayFullScreen As New FieldDescriptor(TerminalServerDisplay, "Full Screen", 100)
    Private Shared TerminalServerDisplayResolution As New FieldDescriptor(TerminalServerDisplay, "Resolution", 100)

    ''' <summary>
    ''' The scriptable keys added here are the same ones the Pane* properties evaluate, so a renamed
    ''' key must be changed in both places.
    ''' </summary>
    Public ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As System.Collections.ArrayList Implements IPortalAdminableControl.GetAdminFieldList
      Get
        Dim fields As ArrayList = New ArrayList

        m_disconnectAction.GetAdminFieldList(fields, context, Nothing)
        m_connectFailedAction.GetAdminFieldList(fields, context, Nothing)
        m_loadingFailedAction.GetAdminFieldList(fields, context, Nothing)

        PortalData.DataCollection.CreateScriptableChoice(fields, context.Item, "TSServer", TerminalServerServerHostname, context, False, Nothing, False)
        PortalData.DataCollection.CreateScriptableChoice(fields, context.Item, "TSUserName", TerminalServerLoginUserName, context, False, Nothing, False)
        PortalData.DataCollection.CreateScriptableChoice(fields, context.Item, "TSPassword", TerminalServerLoginPassword, context, False, Nothing, False)
        PortalData.DataCollection.CreateScriptableChoice(fields, context.Item, "TSDomain", TerminalServerServerDomain, context, False, Nothing, False)
        PortalData.DataCollection.CreateScriptableChoice(fields, context.Item, "TSProgram", TerminalServerStartupProgram, context, False, Nothing, False)
        PortalData.DataCollection.CreateScriptableChoice(fields, context.Item, "TSWorkDir", TerminalServerStartupDirectory, context, False, Nothing, False)
        PortalData.DataCollection.CreateScriptableChoice(fields, context.Item, "TSFullscreen", TerminalServerDisplayFullScreen, context, False, Nothing, False)

        ' Stored values 1 to 6 are the codes PaneResolution returns, and 1 stands for full screen
        ' rather than a pixel size.
        Dim choice As New PortalFieldChoice(context.Item, "TSResolution", TerminalServerDisplayResolution, False, False)
        choice.AddItem("Full Screen", "1", False)
        choice.AddItem("640 x 480", "2", False)
        choice.AddItem("800 x 600", "3", False)
        choice.AddItem("1024 x 768", "4", False)
        choice.AddItem("1280 x 1024", "5", False)
        choice.AddItem("1600 x 1200", "6", False)
        fields.Add(choice)

        Return fields
      End Get
    End Property


    Public Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
      Return False
    End Function

    ''' <summary>
    ''' Returning True makes ASP.NET call RaisePostDataChangedEvent later in the request, so any
    ''' non-empty posted value leads to that handler.
    ''' </summary>
    Public Overridable Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements System.Web.UI.IPostBackDataHandler.LoadPostData
      Dim result As String = postCollection.Item(postDataKey)
      If result <> "" Then
        Return True
      Else
        Return False
      End If
    End Function

    Public Overridable Sub RaisePostDataChangedEvent() Implements System.Web.UI.IPostBackDataHandler.RaisePostDataChangedEvent
      ' The client posts "Disconnect" or "ErrorLoading" under the control's UniqueID, and for a
      ' disconnect it may add an error text under UniqueID & "_ErrorMsg".
      Dim result As String = Request.Params(Me.UniqueID)
      If result = "Disconnect" Then
        ErrorMsg = Request.Params(Me.UniqueID & "_ErrorMsg")
        If ErrorMsg <> "" Then
          m_connectFailedAction.PerformAction(Me.PaneContext)
        Else
          m_disconnectAction.PerformAction(Me.PaneContext)
        End If
      ElseIf result = "ErrorLoading" Then
        ' The loading-failed action runs only when one is configured and the item is not
        ' adminable. In every other case the pane is hidden for this response.
        If m_loadingFailedAction.ActionExists(Me.PaneContext) And Not Me.PaneContext.Item.IsAdminable Then
          m_loadingFailedAction.PerformAction(Me.PaneContext)
        Else
          Me.Visible = False
        End If
      End If
    End Sub

  End Class
