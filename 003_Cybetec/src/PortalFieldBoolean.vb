' Binds one stored setting to a checkbox, either as a plain Boolean or mapped onto a pair of
' custom values. CreateControl builds the checkbox once and then reuses it. DataBind reads the
' stored setting into the box through the Value setter, and Update writes the Value getter back
' through UpdateTo. ValueTrue and ValueFalse decide the mode: when both are null or empty the
' field stores the checked state itself, otherwise it stores whichever of the two matches the box.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PortalFieldBoolean
    Inherits PortalFieldBase

    Public ctrl As CheckBox
    Public Clickable As Boolean = False
    Public ReportChange As Boolean = False
    Public ValueTrue As Object = Nothing
    Public ValueFalse As Object = Nothing
    ''' <summary>
    ''' Fallback passed to ReadValue when the setting has no stored value; the constructors replace
    ''' it only with a non-null argument.
    ''' </summary>
    Public ValueDefault As Object = ""
    Public Text As String = Nothing

    Public Sub New(ByVal item As IPortalItem, ByVal settingName As String, ByVal labelText As String, ByVal description As FieldDescriptor, Optional ByVal clickable As Boolean = False, Optional ByVal reportchange As Boolean = False, Optional ByVal valueDefault As Object = Nothing)
        MyBase.New(item, settingName, description)

		Me.Clickable = clickable
        Me.ReportChange = reportchange
        Me.Text = labelText
        If (valueDefault IsNot Nothing) Then
            Me.ValueDefault = valueDefault
        End If
    End Sub

	Public Sub New(ByVal item As IPortalItem, ByVal settingName As String, ByVal description As FieldDescriptor, Optional ByVal clickable As Boolean = False, Optional ByVal reportchange As Boolean = False, Optional ByVal valueDefault As Object = Nothing)
        MyBase.New(item, settingName, description)

		Me.Clickable = clickable
        Me.ReportChange = reportchange
        If (valueDefault IsNot Nothing) Then
            Me.ValueDefault = valueDefault
        End If
    End Sub

    Public Overrides Function CreateControl(ByVal p As Page, ByVal preventAsync As Boolean) As Control
        If (ctrl Is Nothing) Then
            ctrl = New CheckBox
            ctrl.ID = ControlID
            ' Clickable fields also post back on every toggle, so OnClick can run on the server.
            ctrl.AutoPostBack = ReportChange Or Clickable

            AddHandler CType(ctrl, CheckBox).CheckedChanged, AddressOf OnChange
            If (Clickable) Then
                AddHandler CType(ctrl, CheckBox).CheckedChanged, AddressOf OnClick
            End If

            If (preventAsync) Then ScriptManager.GetCurrent(p).RegisterPostBackControl(ctrl)
            ctrl.Enabled = MyBase.Enabled
            ' A disabled field that is kept fresh is read again on every request, so it needs no
            ' view state.
            ctrl.EnableViewState = MyBase.Enabled OrElse Not KeepDisabledDataFresh
            ctrl.Text = Text
            ctrl.ToolTip = Hint
            Me.FieldClass = "field_notext"
        End If
        Return ctrl
    End Function

    Public Overrides Sub DataBind()
        MyBase.DataBind()
        Try
            ' A failing read or conversion is swallowed, leaving the box as it was created.
            Me.Value = ReadValue(Me.ValueDefault)
        Catch
        End Try
    End Sub
    Public Overrides Sub Update()
        ' Disabled fields are never written back, so a disabled box cannot overwrite the stored
        ' setting.
        If ctrl IsNot Nothing AndAlso Enabled Then
            UpdateTo(ctrl, Me.Value)
        End If
    End Sub

    Public Overrides Property Value() As Object
        Get
            If (ctrl IsNot Nothing) Then
                ' For a disabled field that is kept fresh, the stored value wins over whatever the
                ' box shows.
                If (Not Enabled) AndAlso KeepDisabledDataFresh Then
                    Return ReadValue(ValueDefault)
                End If

                If ValueTrue Is Nothing OrElse CStr(ValueTrue) = "" Then
                    If ValueFalse Is Nothing OrElse CStr(ValueFalse) = "" Then
                        Return ctrl.Checked
                    End If
                End If

                ' Mapped mode: with ValueTrue "Y" and ValueFalse "N", a checked box yields "Y" and
                ' an unchecked one "N".
                Return IIf(ctrl.Checked, ValueTrue, ValueFalse)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As Object)
            If (Not ctrl Is Nothing) Then
                If ValueTrue Is Nothing OrElse CStr(ValueTrue) = "" Then
                    If ValueFalse Is Nothing OrElse CStr(ValueFalse) = "" Then
                        ' Plain mode: anything SafeCBool cannot turn into a Boolean leaves the box
                        ' unchecked.
                        ctrl.Checked = PortalHelper.SafeCBool(Value, False)
                        Exit Property
                    End If
                End If
                Try
                    ' Mapped mode checks the box only when the value equals ValueTrue; if the
                    ' comparison throws, the box keeps its previous state.
                    ctrl.Checked = Value = ValueTrue
                Catch
                End Try
            End If
        End Set
    End Property
End Class
