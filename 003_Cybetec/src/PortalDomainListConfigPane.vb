''' <summary>
''' Admin pane for a list a domain keeps (its users, its roles): the fields of the data source
''' that holds the list. Subclasses add the fields that name the list's columns.
''' </summary>
Public Class PortalDomainListConfigPane
    Implements IPortalItemControl, IPortalAdminableControl

    Private m_context As PortalData.DataContext

    Public Property PaneContext() As PortalData.DataContext Implements Cybetec.IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    Default Public Overridable ReadOnly Property Pane_GetAdminFieldList(ByVal context As PortalData.DataContext) As System.Collections.ArrayList Implements Cybetec.IPortalAdminableControl.GetAdminFieldList
        Get
            Return New ArrayList(PortalData.DataCollection.GetAdminFieldList(context.Item, context, False))
        End Get
    End Property

    Public Function AdminChanged() As Boolean Implements Cybetec.IPortalAdminableControl.AdminChanged
        Return False
    End Function

End Class
