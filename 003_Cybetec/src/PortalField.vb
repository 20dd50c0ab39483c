' A text box field whose target depends on its setting name: either an ordinary item setting or,
' for five fixed names, the item's role lists, name or order. CreateControl builds the TextBox
' once and keeps it in ctrl. DataBind then fills the box and Update writes it back, both picking
' the target through ItemField. Value reads the box text, except that a disabled field with
' KeepDisabledDataFresh set rereads the stored value.
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Text box field. With Rows above 1 it is a multi-line box.
''' </summary>
Public Class PortalField
    Inherits PortalFieldBase

    Public ctrl As TextBox
    Public Clickable As Boolean = False
    Public ReportChange As Boolean = False
    Public Rows As Integer = 1

    ''' <summary>
    ''' width is in characters ("ex"); 0 or less leaves the width to the style.
    ''' </summary>
    Public Sub New(ByVal item As IPortalItem, ByVal settingName As String, ByVal description As FieldDescriptor, Optional ByVal width As Integer = 0, Optional ByVal clickable As Boolean = False, Optional ByVal reportchange As Boolean = False)
        MyBase.New(item, settingName, description)
        Me.Width = width
        Me.Clickable = clickable
        Me.ReportChange = reportchange
    End Sub

    Public Overrides Function CreateControl(ByVal p As Page, ByVal preventAsync As Boolean) As Control
        If ctrl Is Nothing Then
            ctrl = New TextBox
            ctrl.ID = ControlID
            If Rows > 1 Then
                ctrl.TextMode = TextBoxMode.MultiLine
                ctrl.Rows = Rows
            End If
            ' AutoPostBack is on if either flag is set; a clickable field runs both OnChange and
            ' OnClick on TextChanged.
            ctrl.AutoPostBack = ReportChange Or Clickable
            AddHandler ctrl.TextChanged, AddressOf OnChange
            If Clickable Then
                AddHandler ctrl.TextChanged, AddressOf OnClick
            End If
            If preventAsync Then ScriptManager.GetCurrent(p).RegisterPostBackControl(ctrl)
            ctrl.Enabled = MyBase.Enabled
            ' A disabled field keeps no view state when KeepDisabledDataFresh is set, since Value
            ' then rereads the stored value anyway.
            ctrl.EnableViewState = MyBase.Enabled OrElse Not KeepDisabledDataFresh
            ctrl.ToolTip = Hint
        End If
        Return ctrl
    End Function

    ''' <summary>
    ''' "Roles/Access", "Roles/Edit" and "Roles/Admin" (PortalPane's security fields) are the
    ''' item's role lists 0 to 2 (IPortalItem.Roles), "Pane/Name" is its name and "Pane/Order" its
    ''' order, not settings.
    ''' </summary>
    Private ReadOnly Property ItemField() As Integer
        Get
            ' Any other name gives -1, meaning an ordinary setting; "Roles/Edit" gives 1, role
            ' list 1.
            Return Array.IndexOf(New String() {"Roles/Access", "Roles/Edit", "Roles/Admin", "Pane/Name", "Pane/Order"}, SettingName)
        End Get
    End Property

    Public Overrides Sub DataBind()
        MyBase.DataBind()
        Select Case ItemField
            Case -1 : Me.Value = ReadValue("")
            Case 3 : Me.Value = Item.ItemName
            Case 4 : Me.Value = Item.ItemOrder
            ' Indices 0 to 2 reach the role lists through the item's integer indexer.
            Case Else : Me.Value = Item(ItemField)
        End Select
    End Sub

    Public Overrides Sub Update()
        ' Nothing is written before CreateControl has run or while the field is disabled.
        If ctrl IsNot Nothing AndAlso Enabled Then
            Select Case ItemField
                Case -1 : UpdateTo(ctrl, Me.Value)
                Case 3 : Item.ItemName = Me.Value
                ' Text that is not a whole number keeps the current order, which is passed as the
                ' fallback.
                Case 4 : Item.ItemOrder = PortalHelper.SafeCInt(Me.Value, Item.ItemOrder)
                Case Else : Item(ItemField) = Me.Value
            End Select
        End If
    End Sub

    Public Overrides Property Value() As Object
        Get
            ' Before CreateControl there is no box, so the value is Nothing.
            If ctrl Is Nothing Then Return Nothing
            If (Not Enabled) AndAlso KeepDisabledDataFresh Then Return ReadValue("")
            Return ctrl.Text
        End Get
        Set(ByVal Value As Object)
            If ctrl IsNot Nothing Then ctrl.Text = PortalHelper.SafeCStr(Value, "")
        End Set
    End Property
End Class
