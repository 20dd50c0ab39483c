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

    Public Overrides Function Validate() As Boolean
        If ValueExists() AndAlso Not IsNumeric(Me.Value) Then
            AddError(New PortalNotice("Notice_InvalidField", New NameValue("value", Me.Value)))
        End If
        Return MyBase.Validate()
    End Function
End Class
