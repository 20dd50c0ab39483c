' Shows a portal field as a choice list. An enabled field gets a ComboBox whose changes reach
' OnChange. A disabled field shows a ClickableLabel whose text comes from the matching list item.
' The ComboBox is built in both cases and holds the items, so AddItem, Clear and the Value setter
' work in either state. AddItem, Clear and ClearItems all build the control first, so settings
' that CreateControl reads count only if they are set before that first call. A special item value
' stands for null, and two subclasses fill the list at construction with setting names or selector
' names.
Imports System.Web.UI
Public Class PortalFieldChoice
    Inherits PortalFieldBase

    Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal description As FieldDescriptor, Optional ByVal _clickable As Boolean = False, Optional ByVal _reportchange As Boolean = False)
        MyBase.New(_item, _settingName, description)
        Clickable = _clickable
        ReportChange = _reportchange
    End Sub
    Private WithEvents m_comboBoxCtrl As DHTMLControls.ComboBox
    Private m_readonlyCtrl As Web.UI.Control
    Private m_ctrl As Web.UI.Control
    Public Clickable As Boolean = False
    Public ReportChange As Boolean = False
    Public AutoValidate As Boolean = False
    Public ActionIfNull As Boolean = False
    Public SharedValuesKey As String = Nothing
    ''' <summary>
    ''' Raising FillItems here gives owners a point, after the combo box has loaded, at which to
    ''' fill the list.
    ''' </summary>
    Private Sub m_comboBoxCtrl_AfterLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_comboBoxCtrl.AfterLoad
        RaiseEvent FillItems(Me, EventArgs.Empty)
    End Sub

    Public ReadOnly Property ComboBoxCtrl() As DHTMLControls.ComboBox
        Get
            Return m_comboBoxCtrl
        End Get

    End Property
    Public Overrides Function CreateControl(ByVal p As System.Web.UI.Page, ByVal preventAsync As Boolean) As System.Web.UI.Control
        ' Built once; later calls go straight to the postback registration and return the same
        ' control. p may be Nothing, as it is in the internal calls from AddItem and Clear.
        If m_ctrl Is Nothing Then
            m_comboBoxCtrl = New DHTMLControls.ComboBox
            m_comboBoxCtrl.EnableViewStateStorageOfItems = False
            m_comboBoxCtrl.ID = ControlID
            m_comboBoxCtrl.SharedValuesKey = SharedValuesKey
            ' The shared list, which PortalValues_js.aspx?id=<key> sends to the browser.
            If SharedValuesKey <> "" Then System.Web.HttpRuntime.Cache("ListData_" & SharedValuesKey) = New PortalFieldChoicePane.CachedData(m_comboBoxCtrl.Items)
            m_comboBoxCtrl.ToolTip = Hint

            ' A disabled field keeps the hidden combo box as its item store while the label is
            ' what renders. The label's placeholder text is replaced by the Value setter.
            If Not Enabled Then
                m_comboBoxCtrl.Visible = False
                m_readonlyCtrl = New ClickableLabel
                CType(m_readonlyCtrl, ClickableLabel).Text = "Text"
                CType(m_readonlyCtrl, ClickableLabel).Clickable = Clickable
                CType(m_readonlyCtrl, ClickableLabel).Width = Width
                AddHandler CType(m_readonlyCtrl, ClickableLabel).Click, AddressOf OnClick
                m_ctrl = m_readonlyCtrl
                m_readonlyCtrl.ID = ControlID
                ' When KeepDisabledDataFresh is set, the label keeps no view state, so its text
                ' comes from the current request's binding.
                CType(m_readonlyCtrl, ClickableLabel).EnableViewState = Not KeepDisabledDataFresh
            Else
                ' AutoPostBack follows ReportChange, so a change posts back at once only when the
                ' owner asked to hear about changes.
                m_comboBoxCtrl.AutoPostBack = ReportChange
                m_comboBoxCtrl.AutoValidate = AutoValidate
                m_comboBoxCtrl.Enabled = True
                m_comboBoxCtrl.Size = 0
                AddHandler m_comboBoxCtrl.ServerChange, AddressOf OnChange

                m_ctrl = m_comboBoxCtrl
            End If
            FieldClass = "field"
        End If
        ' Runs on every call, not only the first, whenever a page is given with preventAsync.
        If preventAsync AndAlso p IsNot Nothing Then ScriptManager.GetCurrent(p).RegisterPostBackControl(m_ctrl)
        Return m_ctrl
    End Function

    Public Event FillItems(ByVal sender As Object, ByVal args As EventArgs)
    ''' <summary>
    ''' Inserts at index and shifts later items down. With checkForDuplicates, the list is scanned
    ''' by value and the call returns silently if that value exists, so the first title for a value
    ''' wins. Titles pass through FormattedValue; a Nothing title stays Nothing.
    ''' </summary>
    Public Sub AddItem(ByVal index As Integer, ByVal title As String, ByVal value As String, Optional ByVal checkForDuplicates As Boolean = False)
        CreateControl(Nothing, False)
        If m_comboBoxCtrl Is Nothing Then Exit Sub
        If checkForDuplicates Then
            For Each listItem As Web.UI.WebControls.ListItem In m_comboBoxCtrl.Items
                If listItem.Value = value Then Exit Sub
            Next
        End If

        m_comboBoxCtrl.Items.Insert(index, New Web.UI.WebControls.ListItem(If(title IsNot Nothing, FormattedValue(title), Nothing), value))
    End Sub

    ''' <summary>
    ''' Appends: with three items, the new one goes in at index 3.
    ''' </summary>
    Public Sub AddItem(ByVal title As String, ByVal value As String, Optional ByVal checkForDuplicates As Boolean = False)
        CreateControl(Nothing, False)
        AddItem(m_comboBoxCtrl.Items.Count, title, value, checkForDuplicates)
    End Sub
    ''' <summary>
    ''' Also resets the selected value and, when the field is disabled, the label text. ClearItems
    ''' only removes the items.
    ''' </summary>
    Public Sub Clear()
        CreateControl(Nothing, False)
        If Not Enabled Then CType(m_readonlyCtrl, ClickableLabel).Text = ""
        m_comboBoxCtrl.Value = ""
        m_comboBoxCtrl.Items.Clear()
    End Sub
    Public Sub ClearItems()
        CreateControl(Nothing, False)
        m_comboBoxCtrl.Items.Clear()
    End Sub
    ''' <summary>
    ''' Loads the stored value and passes it through the Value setter, which selects the item and
    ''' sets the label.
    ''' </summary>
    Public Overrides Sub DataBind()
        MyBase.DataBind()

        Value = ReadValue(Nothing)
    End Sub
    ''' <summary>
    ''' Item value that stands for null: the getter maps it to Nothing, and the setter selects such
    ''' an item for a Nothing value.
    ''' </summary>
    Public Const NULLVALUE As String = "xxchoicexnullxx"
    Public Overrides Sub Update()
        UpdateTo(m_comboBoxCtrl, Value)
    End Sub

    ''' <summary>
    ''' When enabled, returns the combo box value. When disabled, returns the value the setter
    ''' stored on the label.
    ''' </summary>
    Public Overrides Property Value() As Object
        Get
            If Enabled Then
                If m_comboBoxCtrl IsNot Nothing Then
                    If m_comboBoxCtrl.Value = NULLVALUE Then Return Nothing
                    Return m_comboBoxCtrl.Value
                End If
                Return Nothing
            Else
                If m_readonlyCtrl IsNot Nothing Then Return CType(m_readonlyCtrl, ClickableLabel).Value
                Return Nothing
            End If
        End Get
        Set(ByVal value As Object)
            ' The label starts as the formatted value, or as empty under AutoValidate, and is
            ' replaced by the text of any matching item.
            Dim label As String = CStr(IIf(AutoValidate, String.Empty, FormattedValue(value)))
            m_comboBoxCtrl.Value = CStr(value)
            For Each li As Web.UI.WebControls.ListItem In m_comboBoxCtrl.Items
                ' VB compares Nothing as equal to "", so a Nothing value also selects an item with
                ' an empty value, such as "(Not Set)". If several items match, the last one's text
                ' becomes the label.
                If CStr(value) = li.Value OrElse (li.Value = NULLVALUE AndAlso value Is Nothing) Then
                    li.Selected = True
                    If (li.Value = NULLVALUE) Then m_comboBoxCtrl.Value = NULLVALUE
                    label = li.Text
                End If
            Next
            If Not Enabled Then
                CType(m_readonlyCtrl, ClickableLabel).Text = label
                ' Example: a Nothing value with a null item in the list sets the combo box to
                ' NULLVALUE, so the label is clickable only when ActionIfNull is also set.
                CType(m_readonlyCtrl, ClickableLabel).Clickable = Clickable AndAlso (m_comboBoxCtrl.Value <> NULLVALUE OrElse ActionIfNull)
                CType(m_readonlyCtrl, ClickableLabel).Value = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Lists "(Not Set)" with the value "", then a separator item with the value "_0", then each of the
''' collection's common settings by name. When includeSettings is False, only "(Not Set)" is listed.
''' </summary>
Public Class PortalFieldSettingChoice
    Inherits PortalFieldChoice

    Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal description As FieldDescriptor, ByVal _collection As PortalData.DataCollection, Optional ByVal _reportchange As Boolean = False, Optional ByVal includeSettings As Boolean = True)
        ' The empty argument leaves Clickable False. The AddItem calls below build the control
        ' before the constructor returns.
        MyBase.New(_item, _settingName, description, , _reportchange)

        AddItem("(Not Set)", "", False)
        If includeSettings Then
            AddItem("---- Fields ----------------------", "_0", False)

            If _collection IsNot Nothing Then
                For Each setting As String In _collection.CommonSettings
                    AddItem(setting, setting, False)
                Next
            End If
        End If
    End Sub
End Class

''' <summary>
''' Lists "(Not Set)" and then the session's selectors in sorted order, skipping system selectors.
''' context and its session context must not be Nothing.
''' </summary>
Public Class PortalFieldSelectorChoice
    Inherits PortalFieldChoice

    Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal description As FieldDescriptor, ByVal context As PortalData.DataContext, Optional ByVal _reportchange As Boolean = False)
        MyBase.New(_item, _settingName, description, , _reportchange)

        AddItem("(Not Set)", "", False)

        ' Copied into an ArrayList so the list can be sorted with the default comparer.
        Dim selectors As New ArrayList(context.SessionContext.Selectors.Items(True))
        selectors.Sort()

        For Each selector As String In selectors
            If Not PortalSelector.IsSystemSelector(selector) Then AddItem(selector, selector, False)
        Next
    End Sub
End Class
