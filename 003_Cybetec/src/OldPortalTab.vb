''' <summary>
''' One entry of OldPortalTabs: the tab's title and the name of its item.
''' </summary>
Public Class OldPortalTab
    Public Title As String
    Public ID As String

    Public Sub New()
    End Sub
End Class
