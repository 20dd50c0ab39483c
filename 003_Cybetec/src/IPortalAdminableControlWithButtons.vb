''' <summary>
''' An adminable pane that also offers admin buttons. The buttons are the default member, as
''' PortalPane reads them with CType(pane, IPortalAdminableControlWithButtons)(context).
''' </summary>
Public Interface IPortalAdminableControlWithButtons
    Inherits IPortalAdminableControl

    Shadows Default ReadOnly Property AdminButtons(ByVal context As PortalData.DataContext) As IList

End Interface
