''' <summary>
''' Watches one item at a time, between BeginCatch and EndCatch, for errors reported while it is
''' saved: by the item (SaveFailed) or by its repository (ReportError), as the repositories
''' report write errors instead of throwing them.
''' </summary>
Public Class PortalItemErrorCatcher
    Private m_item As IPortalItem
    Private m_repository As IPortalItemRepository
    Private m_errorOccured As Boolean = False

    Public Sub New()
    End Sub

    Public ReadOnly Property ErrorOccured() As Boolean
        Get
            Return m_errorOccured
        End Get
    End Property

    Public Sub BeginCatch(ByVal item As IPortalItem)
        EndCatch()
        m_errorOccured = False
        m_item = item
        If m_item Is Nothing Then Return
        AddHandler m_item.SaveFailed, AddressOf OnError
        m_repository = m_item.Repository
        If m_repository IsNot Nothing Then AddHandler m_repository.ReportError, AddressOf OnError
    End Sub

    Public Sub EndCatch()
        If m_item IsNot Nothing Then RemoveHandler m_item.SaveFailed, AddressOf OnError
        If m_repository IsNot Nothing Then RemoveHandler m_repository.ReportError, AddressOf OnError
        m_item = Nothing
        m_repository = Nothing
    End Sub

    Private Sub OnError(ByVal sender As Object, ByVal pierArgs As PortalItemErrorEventArgs)
        m_errorOccured = True
    End Sub
End Class
