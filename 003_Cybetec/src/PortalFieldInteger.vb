''' <summary>
''' Text box for a whole number; an empty box clears the setting.
''' </summary>
Public Class PortalFieldInteger
    Inherits PortalFieldNumeric

    Public Sub New(ByVal item As IPortalItem, ByVal settingName As String, ByVal description As FieldDescriptor, Optional ByVal width As Integer = 0, Optional ByVal clickable As Boolean = False, Optional ByVal reportchange As Boolean = False)
        MyBase.New(item, settingName, description, width, clickable, reportchange)
    End Sub

    Protected Overrides Function ToNumber(ByVal text As Object) As Object
        Return PortalHelper.SafeCInt(text, text)
    End Function
End Class
