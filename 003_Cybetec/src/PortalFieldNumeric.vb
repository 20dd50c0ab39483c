''' <summary>
''' Text box for a number with decimals; an empty box clears the setting.
''' </summary>
Public Class PortalFieldNumeric
    Inherits PortalField

    Public Sub New(ByVal item As IPortalItem, ByVal settingName As String, ByVal description As FieldDescriptor, Optional ByVal width As Integer = 0, Optional ByVal clickable As Boolean = False, Optional ByVal reportchange As Boolean = False)
        MyBase.New(item, settingName, description, width, clickable, reportchange)
    End Sub

    ''' <summary>
    ''' Text that is no number is returned as it is, so that Validate reports it.
    ''' </summary>
    Public Overrides Property Value() As Object
        Get
            Dim text As Object = MyBase.Value
            If PortalHelper.SafeCStr(text, "") = "" Then Return Nothing
            If Not IsNumeric(text) Then Return text
            Return ToNumber(text)
        End Get
        Set(ByVal Value As Object)
            MyBase.Value = Value
        End Set
    End Property

    Protected Overridable Function ToNumber(ByVal text As Object) As Object
        Return CDbl(text)
    End Function

    ''' <summary>
    ''' Text that is no number is not written: Update reports it by the field's error marker, and
    ''' the pane that holds the field is refreshed, so that an asynchronous postback's answer shows
    ''' the marker too. A change to such text is not passed on either, since the field table would
    ''' then build its fields again from the item and drop the text and the marker.
    ''' </summary>
    Public Overrides Sub Update()
        If Validate() Then MyBase.Update() Else PortalPane.Update(ctrl)
    End Sub

    Public Overrides Function CreateControl(ByVal p As System.Web.UI.Page, ByVal preventAsync As Boolean) As System.Web.UI.Control
        If ctrl Is Nothing Then
            MyBase.CreateControl(p, preventAsync)
            RemoveHandler ctrl.TextChanged, AddressOf OnChange
            AddHandler ctrl.TextChanged, AddressOf OnNumberChange
        End If
        Return ctrl
    End Function

    Private Sub OnNumberChange(ByVal sender As Object, ByVal e As EventArgs)
        If Not ValueExists() OrElse IsNumeric(Me.Value) Then OnChange(sender, e)
    End Sub

    Public Overrides Function Validate() As Boolean
        If ValueExists() AndAlso Not IsNumeric(Me.Value) Then
            AddError(New PortalNotice("Notice_InvalidField", New NameValue("value", Me.Value)))
        End If
        Return MyBase.Validate()
    End Function
End Class
