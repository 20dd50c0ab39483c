''' <summary>
''' Reads four side settings, named by the prefix followed by Top, Right, Bottom and Left, and
''' writes them as CSS side properties such as "padding-top" when the style prefix is "padding".
''' Blank settings are stored as Nothing, and the set counts as empty only when all four are blank.
''' </summary>
Public Class RectSizes
    Private m_sizes(3) As String
    Private m_isEmpty As Boolean = True
    Private m_written As Boolean = False

    Private Shared settingpostfixes() As String = {"Top", "Right", "Bottom", "Left"}
    Private Shared stylepostfixes() As String = {"-top", "-right", "-bottom", "-left"}

    Sub New(ByVal paneitem As IPortalItem, ByVal settingprefix As String)
        For i As Integer = 0 To 3
            m_sizes(i) = paneitem.ItemSettings.GetStringSetting(settingprefix & settingpostfixes(i), Nothing)
            If m_sizes(i) <> "" Then
                m_isEmpty = False
            Else
                m_sizes(i) = Nothing
            End If
        Next
    End Sub

    Public Sub AddStyleAttributes(ByVal writer As System.Web.UI.HtmlTextWriter, ByVal styleprefix As String)
        If Not m_isEmpty Then
            For i As Integer = 0 To 3
                writer.AddStyleAttribute(styleprefix & stylepostfixes(i), m_sizes(i))
            Next
        End If
        ' Set even when nothing was written, so IsWritten reports only that the call happened.
        m_written = True
    End Sub

    Public ReadOnly Property IsWritten() As Boolean
        Get
            Return m_written
        End Get
    End Property

    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return m_isEmpty
        End Get
    End Property
End Class
