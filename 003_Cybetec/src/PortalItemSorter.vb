''' <summary>
''' Orders items by settings, given as in a data view's sort: "Name", "Price DESC, Name ASC".
''' polarity 1 keeps that order and -1 reverses it. Values compare as PortalHelper.SafeCompare
''' does (numbers as numbers, text without regard to case).
''' </summary>
Public Class PortalItemSorter
    Implements IComparer

    Private m_settings As New List(Of String)
    Private m_directions As New List(Of Integer)

    Public Sub New(ByVal sortBy As String, ByVal polarity As Integer)
        For Each part As String In sortBy.Split(","c)
            Dim words() As String = part.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length > 0 Then
                m_settings.Add(words(0))
                If words.Length > 1 AndAlso String.Compare(words(1), "DESC", True) = 0 Then
                    m_directions.Add(-polarity)
                Else
                    m_directions.Add(polarity)
                End If
            End If
        Next
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        For i As Integer = 0 To m_settings.Count - 1
            Dim result As Integer = PortalHelper.SafeCompare(SettingOf(x, m_settings(i)), SettingOf(y, m_settings(i)), True)
            If result <> 0 Then Return result * m_directions(i)
        Next
        Return 0
    End Function

    Private Shared Function SettingOf(ByVal item As Object, ByVal name As String) As Object
        Dim value As Object = Nothing
        If item IsNot Nothing Then CType(item, IPortalItem).ItemSettings.FindSetting(name, value)
        Return value
    End Function
End Class
