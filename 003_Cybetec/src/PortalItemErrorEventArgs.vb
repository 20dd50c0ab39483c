''' <summary>
''' An error reported for an item: the notice names the message (e.g. "Notice_ReadError") and
''' carries the exception as its evidence.
''' </summary>
Public Class PortalItemErrorEventArgs
    Inherits EventArgs

    Public Item As IPortalItem
    Public Notice As PortalNotice

    Public Sub New(ByVal notice As String, ByVal item As IPortalItem, Optional ByVal ex As Exception = Nothing)
        Me.Item = item
        If ex Is Nothing Then
            Me.Notice = New PortalNotice(notice)
        Else
            Me.Notice = New PortalNotice(notice, Nothing, ex)
        End If
    End Sub
End Class
