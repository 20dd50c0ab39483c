''' <summary>
''' A pane that offers action buttons to every user, not only in admin mode. The buttons are the
''' default member, as PortalPane reads them with CType(pane, IPortalItemControlWithButtons)(context).
''' </summary>
Public Interface IPortalItemControlWithButtons
    Inherits IPortalItemControl

    Default ReadOnly Property ActionButtons(ByVal context As PortalData.DataContext) As IList

End Interface
