' Renders one action control and, on click, runs a shared PortalAction against the pane's
' DataContext. The item setting ActionAppearance chooses the control: clicktext, imagebutton or
' empty give a WrappedImageButton, and button gives a browser button. GetAdminFieldList builds the
' admin fields for the settings that CreateChildControls later reads: Message, IconUrl, Confirm,
' ConfirmText, Hint and ButtonStyle. PaneContext must be set, with both Item and Site, before
' DataBind or EnsureChildControls runs, or the pane builds no control. IntegrityChecker moves old
' setting names to the current ones. PortalActionSitesCollection lists action sites by item path,
' and PortalActionSite runs its action only when asked by its own name.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cybetec.PortalPaneHelper
Imports Cybetec.PortalData


''' <summary>
''' Pane containing an action hyperlink.
''' </summary>
<PortalPane.PaneIntegrityChecker(GetType(PortalActionPane.IntegrityChecker))> _
Public Class PortalActionPane
    Inherits System.Web.UI.UserControl
    Implements IPortalItemControl, _
        IPortalAdminableControl, IDataPane


#Region "Variables"
    ''' <summary>
    ''' Backs PaneContext. Every setting the pane reads goes through this context, so it stays
    ''' Nothing until a caller assigns it.
    ''' </summary>
    Private m_context As PortalData.DataContext
    ''' <summary>
    ''' ItemState is kept on the pane instance itself, unlike Hide, which is stored on the item
    ''' through IDataPaneHelper.
    ''' </summary>
    Protected m_itemState As IDataPane.ItemStates = IDataPane.ItemStates.Normal
    Protected m_dataWriteable As Boolean = True
    Protected m_dataReadable As Boolean = True
    ''' <summary>
    ''' Enabled feeds both the button's Enabled flag and its CSS suffix: "_active" when true,
    ''' "_inactive" when false.
    ''' </summary>
    Protected m_isEnabled As Boolean = True
    ''' <summary>
    ''' Shared, so one PortalAction instance serves every pane of this type. Per-pane values go
    ''' through the DataContext passed on each call (ActionType, PerformAction, PreventAsyncLink,
    ''' GetAdminFieldList), not through fields of the action.
    ''' </summary>
    Protected Shared m_action As New PortalAction("Action", FieldGroups.ActionClick)
#End Region


#Region "Design Time Properties"

    ''' <summary>
    ''' Gets the PortalData that is currently being queried.
    ''' </summary>
    Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets a list of editable design-time properties.
    ''' </summary>
    ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As System.Collections.ArrayList Implements IPortalAdminableControl.GetAdminFieldList
        Get

            Dim fields As System.Collections.ArrayList = New System.Collections.ArrayList
            ' Items that are not adminable get an empty list back.
            If context.Item.IsAdminable Then

                ' The stored choice values are the same lowercase strings that CreateChildControls
                ' switches on after calling ToLower.
                Dim appType As PortalFieldChoice = New PortalFieldChoice(context.Item, "ActionAppearance", PortalFieldPane.DataGeneralDisplayType, False, True)
                appType.AddItem("Clickable Text", "clicktext", False)
                appType.AddItem("Browser Button", "button", False)
                appType.AddItem("Image Button", "imagebutton", False)
                fields.Add(appType)

                IDataPaneHelper.GetAdminFieldList(fields, context.Item, context, False, False)

                ' Lowercased so that both Select Case blocks below match regardless of case. An
                ' empty value is handled in the same way as clicktext.
                Dim appTypeValue As String = context.Item.Value("ActionAppearance").ToLower

                'Message
                PortalData.DataCollection.CreateScriptableChoice(fields, context.Item, "Message", PortalFieldPane.DataAppearanceText, context, False, Nothing, False)

                'Image
                Select Case appTypeValue
                    ' The icon field is offered only for appearances that render a
                    ' WrappedImageButton, because the browser button has no image.
                    Case "imagebutton", "clicktext", ""
                        fields.Add(New PortalFieldFilename(context.Item, "IconUrl", PortalFieldPane.DataAppearanceImageURL, context, 0, False, False))

                End Select

                'Confirm msg
                fields.Add(New PortalFieldBoolean(context.Item, "Confirm", FieldGroups.ActionClickConfirm, False, True))
                ' The ConfirmText field is listed only once Confirm is stored as true, so this
                ' field list changes after the Confirm setting is saved.
                If context.Item.ItemSettings.GetBooleanSetting("Confirm", False) Then
                    PortalData.DataCollection.CreateScriptableChoice(fields, context.Item, "ConfirmText", FieldGroups.ActionClickConfirmText, context, False, Nothing, False)
                End If


                'Databinding
                PortalData.DataCollection.CreateFieldSettingChoice(fields, context.Item, "DataField", PortalFieldPane.DataGeneralDataField, context, False, False, True)

                'Hint
                PortalData.DataCollection.CreateScriptableChoice(fields, context.Item, "Hint", PortalFieldPane.DataOptionsHintText, context, False, Nothing, False)

                ' Only imagebutton is offered the ButtonStyle choice, and only when a Site exists.
                ' CreateChildControls still reads ButtonStyle for every appearance.
                Select Case appTypeValue
                    Case "imagebutton"
                        If Not context.Site Is Nothing Then
                            context.Site.Styles.CreateStyleChoice(fields, context.Item, PortalStyleThemeComponent.Button, "ButtonStyle", FieldGroups.AppearanceStyleButton, context)
                        End If
                End Select

                ' The shared action adds its own fields after the pane's fields, using this call's
                ' context.
                m_action.GetAdminFieldList(fields, context, Nothing)

            End If

            Return fields


        End Get
    End Property

#End Region


#Region "PortalPaneLayout"

    ReadOnly Property ButtonImage(ByVal context As PortalData.DataContext) As String
        Get
            ' IconUrl is evaluated as a scripted value. A resource URL result is turned into its
            ' external content URL, which needs context.Site. Any other result is returned
            ' unchanged.
            Dim icon As String = PortalScript.PortalScriptedValue.EvalToString(context.Item.Value("IconUrl"), context)
            If PortalFile.ResourceUrl.IsResourceUrl(icon) Then
                Dim resUrl As New PortalFile.ResourceUrl(context.Site.SiteInfo, icon)
                icon = resUrl.ExternalUrl(context, IPortalSite.Format.Content)
            End If

            Return icon

        End Get

    End Property

    Public Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged

        ' Returns False whatever the admin settings are.
        Return False

    End Function


#End Region


#Region "IDataControl"

    ''' <summary>
    ''' The item that is to be used.
    ''' </summary>
    Public Property DataField() As String Implements IDataPane.DataField
        Get
            ' Returns "" when the item has no DataField setting.
            Return PaneContext.Item.Value("DataField", "")
        End Get
        Set(ByVal Value As String)
            PaneContext.Item.Value("DataField") = Value
        End Set
    End Property


    Public Property DataType() As String Implements IDataPane.DataType
        Get
            ' The value is read through the shared action, indexed by this pane's context, so it
            ' belongs to the context and not to the action instance.
            Return m_action(PaneContext)
        End Get
        Set(ByVal Value As String)
            m_action(PaneContext) = Value
        End Set
    End Property


    Public Property Value() As Object Implements IDataPane.Value
        Get
        End Get
        Set(ByVal Value As Object)
        End Set
    End Property


    ReadOnly Property ValueExists() As Boolean Implements IDataPane.ValueExists
        Get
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


    Public Property Enabled() As Boolean Implements IDataPane.Enabled
        Get
            Return m_isEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_isEnabled = Value
        End Set
    End Property

    Public Event Command As ICommandPane.CommandEventHandler Implements ICommandPane.Command

    Public Overridable Sub OnCommand(ByVal e As ICommandPane.CommandEventArgs) Implements ICommandPane.OnCommand
        Dim Context As PortalData.DataContext = Me.PaneContext
        ' Without a context no Command is raised, and the data item is not told either.
        If Context Is Nothing Then Return

        ' Listeners of this pane are notified first. Then the bound data item is notified, if it
        ' implements IPortalCommandItem.
        RaiseEvent Command(Me, e)

        If TypeOf Context.DataItem Is IPortalCommandItem Then
            CType(Context.DataItem, IPortalCommandItem).RaiseCommand(e)
        End If
    End Sub

    Public Event Change As IDataPane.ChangeEventHandler Implements IDataPane.Change
    Public Overridable Sub OnChange(ByVal sender As Object, ByVal e As System.EventArgs) Implements IDataPane.OnChange
        Dim Context As PortalData.DataContext = Me.PaneContext

        If Context Is Nothing Then Return
        ' Raises Change with this pane as the sender and EventArgs.Empty, so the incoming sender
        ' and args are not passed on.
        RaiseEvent Change(Me, System.EventArgs.Empty)

    End Sub

    Public Sub OnSaveRequest(ByVal sender As Object, ByVal e As IDataPane.SaveRequestArgs) Implements IDataPane.OnSaveRequest

    End Sub

#End Region


#Region "Action"

    Public Overrides Sub DataBind() Implements IDataPane.DataBind
        ' Builds the action control if it has not been built yet. MyBase.DataBind is not called,
        ' so child controls are not data bound here.
        Me.EnsureChildControls()
    End Sub

    Public Sub DataBindToDefault() Implements IDataPane.DataBindToDefault

    End Sub

    Protected Sub ClickAction(ByVal sender As Object, ByVal e As PortalActionButtonClickEventArgs)
        ' Has the signature of a PortalActionButtonClickEventArgs click handler. Like Action, it
        ' ends in PerformAction.
        Me.PerformAction()
    End Sub

    Protected Sub Action(ByVal sender As Object, ByVal e As EventArgs)
        ' CreateChildControls attaches this handler to the Click event of either button kind.
        Me.PerformAction()
    End Sub

    Protected Sub PerformAction()
        ' The single shared action runs with this pane's context, which carries all per-pane
        ' values.
        m_action.PerformAction(Me.PaneContext)
    End Sub

#End Region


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

    Protected Overrides Sub CreateChildControls()

        ' Clearing first means a rebuild never leaves two controls with the ID "BTN".
        Me.Controls.Clear()

        ' Item supplies the settings and Site supplies the styles, so without them the pane stays
        ' empty.
        If PaneContext Is Nothing OrElse PaneContext.Item Is Nothing OrElse PaneContext.Site Is Nothing Then Return

        Dim Confirmed As Boolean
        Dim ActionImage As String
        Dim appType As String

        Dim ActionQuestion As String
        Dim ActionText As String
        Dim ActionHint As String

        Dim lnk As WebControl

        Dim headerStyle As String = ""

        Dim styles As PortalStyles = PaneContext.Site.Styles
        If Not styles Is Nothing Then
            Dim style As PortalStyles.PortalStyleReference = Nothing
            ' Looks up a themed Button style from the item's ButtonStyle setting. The CSS class is
            ' used as a base name that suffixes are appended to.
            style = styles.ThemedStyle(PaneContext.Item, PortalStyleThemeComponent.Button, PaneContext.Item, PaneContext, "ButtonStyle")
            If Not style Is Nothing Then
                headerStyle = style.CSSClass
            End If

        End If

        ' Example: with no style found, an enabled link button gets the class
        ' "but_default_active", and a browser button gets "but_default_input".
        If headerStyle = "" Then
            headerStyle = "but_default"
        End If

        '*****************************
        '* Get settings
        appType = PaneContext.Item.Value("ActionAppearance").ToLower
        ActionText = Nothing
        ActionImage = Nothing

        ' Message is evaluated as a scripted value against this pane's context.
        ActionText = PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("Message"), PaneContext)

        Select Case appType
            Case "clicktext", "", "imagebutton"
                ActionImage = ButtonImage(PaneContext)
        End Select


        ' ActionQuestion stays Nothing unless Confirm is true. A ConfirmText that is set is then
        ' evaluated as a script, while an empty one is left as it is.
        Confirmed = PaneContext.Item.ItemSettings.GetBooleanSetting("Confirm", False)
        ActionQuestion = Nothing
        If Confirmed Then
            ActionQuestion = PaneContext.Item.Value("ConfirmText")
            If ActionQuestion <> "" Then
                ActionQuestion = PortalScript.PortalScriptedValue.EvalToString(ActionQuestion, PaneContext)
            End If
        End If


        '*************************
        '* Create action

        Select Case appType
            Case "clicktext", "", "imagebutton"
                ' Both clicktext and imagebutton use the same control, which gets both the image
                ' and the text.
                Dim lnkBtn As New WrappedImageButton
                lnkBtn.ImageUrl = ActionImage
                lnkBtn.Text = ActionText
                ' Example: base "but_default" gives "but_default_active" when enabled and
                ' "but_default_inactive" when disabled.
                lnkBtn.CssClass = headerStyle & IIf(Me.Enabled, "_active", "_inactive")
                lnkBtn.Enabled = Me.Enabled()
                ' The confirm text goes to the button's ConfirmText property, where Nothing means
                ' no confirmation. The browser button below adds its own onclick instead.
                lnkBtn.ConfirmText = ActionQuestion

                AddHandler lnkBtn.Click, AddressOf Me.Action
                ' Both kinds of control use the ID "BTN". Only one of them can exist, because
                ' Controls was cleared above.
                lnkBtn.ID = "BTN"
                Me.Controls.Add(lnkBtn)

                lnk = lnkBtn

            Case "button"
                Dim lnkBtn As New System.Web.UI.WebControls.Button
                ' Message is evaluated again here in the same way as ActionText.
                lnkBtn.Text = PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("Message"), PaneContext)
                lnkBtn.Enabled = Me.Enabled
                lnkBtn.CssClass = headerStyle & "_input"

                AddHandler lnkBtn.Click, AddressOf Me.Action
                ' An id on the input lets the page's script find it among the whole-page postback controls.
                lnkBtn.ID = "BTN"
                If ActionQuestion <> "" Then
                    ' Backslashes, single quotes and line breaks are escaped for the JavaScript
                    ' string literal. For example, Don't becomes 'Don\'t'. Returning the confirm
                    ' result lets Cancel stop the postback.
                    lnkBtn.Attributes.Add("onclick", "javascript: return window.confirm('" & PortalHelper.EscapeJSLiteral(ActionQuestion) & "');")
                End If

                Me.Controls.Add(lnkBtn)

                lnk = lnkBtn

            Case Else
                ' An unknown appearance value gives no control, so no postback registration and no
                ' tooltip follow.
                lnk = Nothing

        End Select

        If Not lnk Is Nothing Then
            ' When the action asks for it, the control is registered with the page's ScriptManager
            ' for a full postback instead of an async one.
            If m_action.PreventAsyncLink(PaneContext) Then
                ScriptManager.GetCurrent(Me.Page).RegisterPostBackControl(lnk)
            End If
            ' The hint is evaluated only when a control exists to carry the tooltip. An empty hint
            ' leaves ToolTip unset.
            ActionHint = PortalScript.PortalScriptedValue.EvalToString(PaneContext.Item.Value("Hint"), PaneContext)
            If ActionHint <> "" Then
                lnk.ToolTip = ActionHint
            End If
        End If

    End Sub


#Region "PortalPaneIntegrityChecker"

    ''' <summary>
    ''' Integrity rules for action panes, referred to by the PaneIntegrityChecker attribute on the
    ''' class.
    ''' </summary>
    Protected Friend Class IntegrityChecker
        Implements PortalPane.IPaneIntegrityChecker

        Public Overridable Function CheckIntegrity(ByVal item As IPortalItem, ByVal report As PortalIntegrity.IntegrityReport) As Boolean Implements PortalPane.IPaneIntegrityChecker.CheckIntegrity
            ' Maps old setting names onto current ones: ActionImage and ActionImageCustom both map
            ' to IconUrl, and ActionText maps to Message.
            PortalIntegrity.CheckIntegrityMoveSetting(item, "ActionImage", "IconUrl", report)
            PortalIntegrity.CheckIntegrityMoveSetting(item, "ActionImageCustom", "IconUrl", report)
            PortalIntegrity.CheckIntegrityMoveSetting(item, "ActionText", "Message", report)

            ' Returns True whatever the moves report.
            Return True
        End Function

        Public Overridable Function CheckChildIntegrity(ByVal item As IPortalItem, ByVal childItem As IPortalItem, ByVal report As PortalIntegrity.IntegrityReport) As Boolean Implements PortalPane.IPaneIntegrityChecker.CheckChildIntegrity
            ' Child items are not checked and always pass.
            Return True
        End Function
    End Class


#End Region

End Class


#Region "PortalActionSitesCollection"

''' <summary>
''' An associative array of ActionSites
''' </summary>
Public Class PortalActionSitesCollection
    ''' <summary>
    ''' Holds ActionSiteItem entries in the order they were added. The same path may appear more
    ''' than once, and each entry is kept.
    ''' </summary>
    Protected m_collection As System.Collections.ArrayList

    Public Sub New()
        Me.m_collection = New System.Collections.ArrayList
    End Sub

    Public Sub Add(ByVal context As PortalData.DataContext, ByVal actionSite As IPortalActionSite)
        Dim item As New ActionSiteItem
        ' The key is the item path built from the context. FindSites compares against this same
        ' form of path.
        item.Path = PortalItemHelper.BuildPathToItem(context)
        item.ActionSite = actionSite
        m_collection.Add(item)
    End Sub

    ''' <summary>
    ''' Scans every entry and returns a new list of all sites whose path equals the one given. The
    ''' list is empty when none match.
    ''' </summary>
    Public Function FindSites(ByVal path As String) As System.Collections.ArrayList
        Dim found As New System.Collections.ArrayList
        For Each i As ActionSiteItem In Me.m_collection
            If i.Path = path Then
                found.Add(i.ActionSite)
            End If
        Next

        Return found

    End Function

    Private Class ActionSiteItem
        Public Path As String
        Public ActionSite As IPortalActionSite
    End Class
End Class


#End Region


#Region "PortalActionSite"

''' <summary>
''' Represents a full-page action site.
''' This implements the IPortalActionSite interface, you should
''' implement the Control that is the action site (e.g. PortalPage), and create one of 
''' these via the constructor passing the implementation.
''' </summary>
Public Class PortalActionSite
    Implements Cybetec.IPortalActionSite

    ''' <summary>
    ''' The context and the action are fixed at construction, and each PerformAction call reuses
    ''' them.
    ''' </summary>
    Protected m_context As PortalData.DataContext
    Protected m_action As PortalAction

    Public Sub New(ByVal Context As PortalData.DataContext, ByVal Action As PortalAction)
        m_context = Context
        m_action = Action
    End Sub

    Public Sub PerformAction(ByVal Name As String) Implements IPortalActionSite.PerformAction
        ' Any other name is ignored, so a caller can send one name to many sites and only the
        ' matching action runs.
        If Name <> m_action.Name Then Exit Sub

        m_action.PerformAction(m_context)
    End Sub

End Class

#End Region
