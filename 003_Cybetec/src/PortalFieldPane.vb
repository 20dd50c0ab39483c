Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' The pane that shows one data field (DataField) of the data item, e.g. a column of a list row,
''' as text formatted by DataFormat. In the Edit and Add states, while enabled, it is an input of its
''' DataType ("text", "number", "boolean") that takes part in the list's two-pass save: it checks the
''' entry (a number where one is asked for; not empty when Mandatory) and then writes it into the item.
''' The descriptors of the settings the data panes (action, frame) share live here too.
''' </summary>
Public Class PortalFieldPane
    Inherits Control
    Implements IPortalItemControl, IDataPane, IPortalXMLRenderableControl, INamingContainer

    Public Shared DataAppearance As New FieldSubGroup(FieldGroups.Data, "Appearance", 5)

    Public Shared DataGeneralDisplayType As New FieldDescriptor(FieldGroups.DataGeneral, "Display Type", 0)
    Public Shared DataGeneralDataField As New FieldDescriptor(FieldGroups.DataGeneral, "Data Field", 10)
    Public Shared DataAppearanceText As New FieldDescriptor(DataAppearance, "Text", 0)
    Public Shared DataAppearanceImageURL As New FieldDescriptor(DataAppearance, "Image URL", 10)
    Public Shared DataOptionsHintText As New FieldDescriptor(FieldGroups.DataOptions, "Hint Text", 10)

    Private Shared m_xmlRendererHelper As New PortalXMLRendererControlHelper(PortalXMLRendererControlHelper.ModeFlags.Data)

    Private m_context As PortalData.DataContext
    Private m_field As PortalFieldBase
    Private m_itemState As IDataPane.ItemStates = IDataPane.ItemStates.Normal
    Private m_enabled As Boolean = True
    Private m_dataWriteable As Boolean = True
    Private m_dataReadable As Boolean = True
    Private m_minValue As Object
    Private m_maxValue As Object

    ''' <summary>
    ''' The display type for a column of the given .NET type name (as in "Price:Decimal"): "date",
    ''' "number", "boolean" or "text". The field's DataFormat comes from the class setting
    ''' "SuggestedFormat-" plus this type.
    ''' </summary>
    Public Shared Function SuggestDataType(ByVal dataField As String) As String
        Select Case LCase(dataField)
            Case "datetime", "date", "datetimeoffset", "timespan"
                Return "date"
            Case "byte", "sbyte", "int16", "int32", "int64", "uint16", "uint32", "uint64", "single", "double", "decimal"
                Return "number"
            Case "boolean"
                Return "boolean"
            Case Else
                Return "text"
        End Select
    End Function

    Public Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' Built at Load, so a posted entry reaches the input before the save command runs.
        MyBase.OnLoad(e)
        EnsureChildControls()
    End Sub

    Protected Overrides Sub CreateChildControls()
        If PaneContext Is Nothing OrElse PaneContext.Item Is Nothing Then Return
        Dim item As IPortalItem = PaneContext.Item
        If Enabled AndAlso DataWriteable AndAlso (ItemState And (IDataPane.ItemStates.Edit Or IDataPane.ItemStates.Add)) <> 0 Then
            Select Case DataType
                Case "number"
                    m_field = New PortalFieldNumeric(item, DataField, Nothing)
                Case "boolean"
                    m_field = New PortalFieldBoolean(item, DataField, Nothing)
                Case Else
                    m_field = New PortalField(item, DataField, Nothing)
            End Select
            m_field.ValidateMandatory = item.ItemSettings.GetBooleanSetting("Mandatory", False)
            m_field.Hint = item.Value("Hint")
            Controls.Add(m_field.CreateControlWithExtras(Me, PaneContext, Nothing, False))
            m_field.DataBind()
        ElseIf DataReadable Then
            Dim text As New Label
            text.Text = System.Web.HttpUtility.HtmlEncode(PortalHelper.SafeCStr(Value, "", If(item.Value("DataFormat") = "", Nothing, item.Value("DataFormat"))))
            text.ToolTip = item.Value("Hint")
            Controls.Add(text)
        End If
    End Sub

    Public Sub RenderToXML(ByVal renderer As PortalXMLRenderer) Implements IPortalXMLRenderableControl.RenderToXML
        m_xmlRendererHelper.RenderToXML(renderer, PaneContext)
    End Sub

#Region "IDataPane"

    Public Property DataField() As String Implements IDataPane.DataField
        Get
            Return PaneContext.Item.Value("DataField", "")
        End Get
        Set(ByVal Value As String)
            PaneContext.Item.Value("DataField") = Value
        End Set
    End Property

    Public Property DataType() As String Implements IDataPane.DataType
        Get
            Return PaneContext.Item.Value("DataType", "")
        End Get
        Set(ByVal Value As String)
            PaneContext.Item.Value("DataType") = Value
        End Set
    End Property

    ''' <summary>
    ''' The field's value in the data item (Nothing when there is none); set, it is written there.
    ''' </summary>
    Public Property Value() As Object Implements IDataPane.Value
        Get
            Dim result As Object = Nothing
            If DataField <> "" Then PaneContext.Eval(DataField, result)
            Return result
        End Get
        Set(ByVal Value As Object)
            PaneContext.SetValue(DataField, Value, False)
        End Set
    End Property

    Public ReadOnly Property ValueExists() As Boolean Implements IDataPane.ValueExists
        Get
            Return PortalHelper.SafeCStr(Value, "") <> ""
        End Get
    End Property

    Public Property MinValue() As Object Implements IDataPane.MinValue
        Get
            Return m_minValue
        End Get
        Set(ByVal Value As Object)
            m_minValue = Value
        End Set
    End Property

    Public Property MaxValue() As Object Implements IDataPane.MaxValue
        Get
            Return m_maxValue
        End Get
        Set(ByVal Value As Object)
            m_maxValue = Value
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
        Set(ByVal Value As IDataPane.ItemStates)
            m_itemState = Value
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

    ''' <summary>
    ''' The first pass only checks the entry, the second writes it into the data item.
    ''' </summary>
    Public Sub OnSaveRequest(ByVal sender As Object, ByVal e As IDataPane.SaveRequestArgs) Implements IDataPane.OnSaveRequest
        If m_field Is Nothing Then Return
        If e.validating Then
            If Not m_field.Validate() Then e.failValidation = True
        Else
            m_field.Update()
        End If
    End Sub

    Public Overrides Sub DataBind() Implements IDataPane.DataBind
        ChildControlsCreated = False
        Controls.Clear()
        EnsureChildControls()
    End Sub

    Public Sub DataBindToDefault() Implements IDataPane.DataBindToDefault
        DataBind()
    End Sub

    Public Event Change As IDataPane.ChangeEventHandler Implements IDataPane.Change

    Public Sub OnChange(ByVal sender As Object, ByVal e As EventArgs) Implements IDataPane.OnChange
        RaiseEvent Change(Me, EventArgs.Empty)
    End Sub

    Public Event Command As ICommandPane.CommandEventHandler Implements ICommandPane.Command

    Public Sub OnCommand(ByVal e As ICommandPane.CommandEventArgs) Implements ICommandPane.OnCommand
        RaiseEvent Command(Me, e)
    End Sub

#End Region

End Class
