''' <summary>
''' An adminable container that adds admin buttons to each contained item. The buttons are the
''' default member, as PortalPane reads them with
''' CType(container, IPortalAdminableContainerWithSubButtons)(item, context).
''' </summary>
Public Interface IPortalAdminableContainerWithSubButtons
    Inherits IPortalAdminableContainer

    Shadows Default ReadOnly Property SubItemAdminButtons(ByVal item As IPortalItem, ByVal context As PortalData.DataContext) As IList

End Interface
