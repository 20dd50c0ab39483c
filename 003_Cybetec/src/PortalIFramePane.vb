''' <summary>
''' Renders a single IFRAME whose address, name, size and border come from the pane item's settings.
''' GetAdminFieldList offers those settings for editing using the shared field descriptors, then
''' appends the common data-pane fields from IDataPaneHelper. During pre-render, a visible pane
''' includes a shared script and appends its frame id and size values to client-side arrays. Render
''' then writes the frame with that same id, ClientID plus "_docframe", so the script and the markup
''' must stay in step. The pane carries no data value: ValueExists is False and DataType reports
''' text.
''' </summary>
<PortalPane.PortalPaneBlockType()> _
Class PortalIFramePane
	Inherits System.Web.UI.UserControl
    Implements IPortalItemControl, IPortalAdminableControl, IDataPane

    
#Region "Control Package Property Implementations"
    ''' <summary>
    ''' Assigned by the host through PaneContext; most members read PaneContext.Item, so the context
    ''' must be set before settings are read or the control renders.
    ''' </summary>
    Private m_context As PortalData.DataContext
    Protected m_itemState As IDataPane.ItemStates = IDataPane.ItemStates.Normal
    Protected m_dataWriteable As Boolean = True
    Protected m_dataReadable As Boolean = True

    Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    Public ReadOnly Property GetAdminFieldList(ByVal context As CybeTec.PortalData.DataContext) As System.Collections.ArrayList Implements IPortalAdminableControl.GetAdminFieldList
        Get
            Dim fields As New System.Collections.ArrayList
            ' The URL and frame name are stored as scriptable choices; IFrameUrl later evaluates
            ' the stored URL through PortalScriptedValue.
            PortalData.DataCollection.CreateScriptableChoice(fields, context.Item, "IFrameUrl", HTMLWindowGeneralURL, context, False, Nothing, False)
            PortalData.DataCollection.CreateScriptableChoice(fields, context.Item, "IFrameName", HTMLWindowGeneralFrameName, context, False, Nothing, False)
            ' When width, height or external height is blank, the properties below fall back to
            ' "100%", an empty height and "400px" respectively.
            fields.Add(New PortalField(context.Item, "IFrameUrlWidth", HTMLWindowOptionsWidth, 10, False, False))
            fields.Add(New PortalField(context.Item, "IFrameUrlHeight", HTMLWindowOptionsHeight, 10, False, False))
            fields.Add(New PortalField(context.Item, "IFrameUrlHeightExternal", HTMLWindowOptionsHeightExternal, 10, False, False))
            fields.Add(New PortalFieldBoolean(context.Item, "IFrameBorder", HTMLWindowOptionsBorder, False, False, Nothing))

            'From IDataPaneHelper
            IDataPaneHelper.GetAdminFieldList(fields, context.Item, context, False, False)

            Return fields
        End Get
    End Property

    Public Function AdminChanged() As Boolean Implements CybeTec.IPortalAdminableControl.AdminChanged
        Return False
    End Function


    Public Property DataField() As String Implements IDataPane.DataField
        Get
            ' The field name lives in the item's settings and defaults to an empty string.
            Return PaneContext.Item.Value("DataField", "")
        End Get
        Set(ByVal Value As String)
            PaneContext.Item.ItemSettings.SetSetting("DataField", Value, Nothing)
        End Set
    End Property

    Public Property Value() As Object Implements IDataPane.Value
        Get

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

        End Get
        Set(ByVal Value As Object)
        End Set
    End Property
    Public Property MaxValue() As Object Implements IDataPane.MaxValue
        Get

        End Get
        Set(ByVal Value As Object)
        End Set
    End Property


    ''' <summary>
    ''' The hidden state is kept with the item through IDataPaneHelper rather than in this control.
    ''' </summary>
    Public Property Hide() As IDataPane.ItemStates Implements IDataPane.Hide
        Get
            Return IDataPaneHelper.Hide(PaneContext.Item)
        End Get
        Set(ByVal Value As IDataPane.ItemStates)
            IDataPaneHelper.Hide(PaneContext.Item) = Value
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


    ''' <summary>
    ''' Declared as Object but only ever assigned Booleans; the getter converts it back.
    ''' </summary>
    Dim m_enabled As Object = True
    Public Property Enabled() As Boolean Implements IDataPane.Enabled
        Get
            ' A data item whose ItemID is -4 disables the pane regardless of the stored flag.
            If (PaneContext.DataItem IsNot Nothing) AndAlso PaneContext.DataItem.ItemID = -4 Then Return False
            Return m_enabled
        End Get
        Set(ByVal Value As Boolean)
            m_enabled = Value
        End Set
    End Property

    Public Sub DataBindToDefault() Implements IDataPane.DataBindToDefault

    End Sub


    Public Event Command As ICommandPane.CommandEventHandler Implements ICommandPane.Command
    ''' <summary>
    ''' Without a context nothing happens. Otherwise, listeners on this pane's Command event hear it
    ''' first, then a data item implementing IPortalCommandItem receives the same arguments.
    ''' </summary>
    Public Overridable Sub OnCommand(ByVal e As ICommandPane.CommandEventArgs) Implements ICommandPane.OnCommand
        Dim context As PortalData.DataContext = PaneContext
        If context Is Nothing Then Exit Sub
        RaiseEvent Command(Me, e)
        If TypeOf context.DataItem Is IPortalCommandItem Then
            CType(context.DataItem, IPortalCommandItem).RaiseCommand(e)
        End If
    End Sub

    Public Event Change As IDataPane.ChangeEventHandler Implements IDataPane.Change
    Public Overridable Sub OnChange(ByVal sender As Object, ByVal e As EventArgs) Implements IDataPane.OnChange
        Dim context As PortalData.DataContext = PaneContext
        If context Is Nothing Then Exit Sub
        ' The incoming sender and arguments are not passed on; listeners see this pane and
        ' EventArgs.Empty.
        RaiseEvent Change(Me, EventArgs.Empty)
    End Sub

    Public Property DataType() As String Implements IDataPane.DataType
        Get
            Return "text"
        End Get
        Set(ByVal Value As String)

        End Set
    End Property
    Public Sub OnSaveRequest(ByVal sender As Object, ByVal e As IDataPane.SaveRequestArgs) Implements IDataPane.OnSaveRequest
        If PaneContext.Item Is Nothing Then Exit Sub
        If e.validating Then
        Else
            'Saving
            If PaneContext.DataItem IsNot Nothing Then
                Select Case DataField
                    Case ""
                End Select
            End If
        End If
    End Sub

    Public Overrides Sub DataBind() Implements IDataPane.DataBind
    End Sub

    ''' <summary>
    ''' The property is untyped, so it returns Object. The stored value is first evaluated as a
    ''' script, and a result recognised as a resource URL is converted into an external content URL
    ''' for the current site.
    ''' </summary>
    Public ReadOnly Property IFrameUrl()
        Get
            Dim url As String
            url = PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("IFrameUrl", ""), PaneContext, Nothing, Nothing, Nothing)
            If PortalFile.ResourceUrl.IsResourceUrl(url) Then
                Dim rurl As New PortalFile.ResourceUrl(PaneContext.Site.SiteInfo, url, Nothing)
                url = rurl.ExternalUrl(PaneContext, IPortalSite.Format.Content, False)
            End If
            Return url
        End Get
    End Property

    Public ReadOnly Property IFrameWidth() As String
        Get
            Dim width = PaneContext.Item.ItemSettings.GetStringSetting("IFrameUrlWidth", "")
            ' A blank width means the frame fills its container at 100%.
            Return IIf(width = "", "100%", width)
        End Get
    End Property

    Public ReadOnly Property IFrameHeight() As String
        Get
            Dim height As String = PaneContext.Item.ItemSettings.GetStringSetting("IFrameUrlHeight", "")
            ' A blank height is returned as an empty string, which the admin label describes as
            ' autosize; it reaches the client arrays unchanged.
            Return height
        End Get
    End Property

    Public ReadOnly Property IFrameName() As String
        Get
            ' The default name is built from UniqueID, while the frame's ID attribute uses
            ' ClientID.
            Dim frameName As String = PaneContext.Item.ItemSettings.GetStringSetting("IFrameName", Me.UniqueID & "_docframe")
            Return frameName
        End Get
    End Property

    Public ReadOnly Property IFrameHeightExternal() As String
        Get
            Dim height As String = PaneContext.Item.ItemSettings.GetStringSetting("IFrameUrlHeightExternal", "")
            ' External sites get 400px when no height is set.
            Return IIf(height = "", "400px", height)
        End Get
    End Property


    Public ReadOnly Property IFrameBorder()
        Get
            Return PaneContext.Item.ItemSettings.GetBooleanSetting("IFrameBorder", False)
        End Get
    End Property

#End Region

#Region "Field Descriptors"

    ''' <summary>
    ''' These shared descriptors label and group the fields built in GetAdminFieldList under a "Web
    ''' Doc Frame" group with General and Options sub-groups.
    ''' </summary>
    Public Shared HTMLWindowGroup As New FieldGroup("Web Doc Frame", 100)
    Public Shared HTMLWindowGeneral As New FieldSubGroup(HTMLWindowGroup, "General", 0)
	Public Shared HTMLWindowGeneralURL As New FieldDescriptor(HTMLWindowGeneral, "URL", 0)
	Public Shared HTMLWindowGeneralFrameName As New FieldDescriptor(HTMLWindowGeneral, "Frame Name (Target)", 10)

	Public Shared HTMLWindowOptions As New FieldSubGroup(HTMLWindowGroup, "Options", 10)
    Public Shared HTMLWindowOptionsBorder As New FieldDescriptor(HTMLWindowOptions, "Border", 100)
    Public Shared HTMLWindowOptionsWidth As New FieldDescriptor(HTMLWindowOptions, "Width", 10)
    Public Shared HTMLWindowOptionsHeight As New FieldDescriptor(HTMLWindowOptions, "Height (leave blank for autosize)", 20)
    Public Shared HTMLWindowOptionsHeightExternal As New FieldDescriptor(HTMLWindowOptions, "Height for external (unsecure) sites.", 21)

#End Region


    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        If Visible Then
            ' Keying the include by type and name registers the script file once per page, however
            ' many panes are present.
            Page.ClientScript.RegisterClientScriptInclude(Me.GetType, "PortalIFramePane", "Scripts/PortalIFramePane.js")
            ' The startup script is keyed by ClientID, so each pane adds one entry. The four
            ' arrays are appended together, so index i in each describes the same frame. Setting
            ' values are JavaScript-string encoded before being placed in quoted literals.
            Page.ClientScript.RegisterStartupScript(Me.GetType, Me.ClientID, "<script language=javascript>pifp_iframeids[pifp_iframeids.length]=""" & Me.ClientID & "_docframe"";pifp_iframeheight[pifp_iframeheight.length]=""" & Web.HttpUtility.JavaScriptStringEncode(Me.IFrameHeight) & """;pifp_iframewidth[pifp_iframewidth.length]=""" & Web.HttpUtility.JavaScriptStringEncode(Me.IFrameWidth) & """;pifp_iframeheightexternal[pifp_iframeheightexternal.length]=""" & Web.HttpUtility.JavaScriptStringEncode(Me.IFrameHeightExternal) & """;</script>")
        End If
        MyBase.OnPreRender(e)
    End Sub

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' The base content is written first, so any markup from the control's template comes
        ' before the frame.
        MyBase.Render(writer)
        Writer.WriteBeginTag("IFRAME")
        ' Double quotes are replaced by &quot; so that a setting cannot end the quoted attribute
        ' early.
        Writer.WriteAttribute("NAME", Replace(IFrameName, """", "&quot;"))
        Writer.WriteAttribute("SRC", Replace(Me.IFrameUrl, """", "&quot;"))
        Writer.WriteAttribute("ID", Me.ClientID & "_docframe")
        ' IIf yields a boxed 1 or 0, which is converted to the attribute text "1" or "0".
        Writer.WriteAttribute("FRAMEBORDER", IIf(Me.IFrameBorder, 1, 0))
        ' The start tag is closed and the end tag follows at once, so the frame has no inner
        ' content.
        Writer.Write(System.Web.UI.HtmlTextWriter.TagRightChar)

        Writer.WriteEndTag("IFRAME")

    End Sub

End Class
