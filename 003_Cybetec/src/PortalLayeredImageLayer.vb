' Base control for layers of the layered-image pane. It holds the data context and supplies shared
' field groups that derived layers attach their descriptors to. It also gives default rendering
' and admin behaviour, which subclasses such as the image layer extend by calling MyBase or
' overriding.
Imports Cybetec.Portal

Public Class PortalLayeredImageLayer
    Inherits System.Web.UI.UserControl
    Implements IPortalItemControl, IPortalAdminableControl, IPortalLayeredImageLayer, ISubLayoutPane

    Private m_context As PortalData.DataContext
    ''' <summary>
    ''' Shared, so every layer subclass files its admin fields under the same Layer group with its
    ''' Content and Options subgroups.
    ''' </summary>
    Public Shared Layer As New FieldGroup("Layer", 100)
    Public Shared LayerContent As New FieldSubGroup(Layer, "Content", 0)
    Public Shared LayerOptions As New FieldSubGroup(Layer, "Options", 100)
    Protected Shared LayerOptionsOrder As New FieldDescriptor(LayerOptions, "Order", 10)

    ''' <summary>
    ''' Starts in normal show mode until the host sets another.
    ''' </summary>
    Private m_showMode As ISubLayoutPane.ShowModeTypes = ISubLayoutPane.ShowModeTypes.SHOW_NORMAL

    Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    ''' <summary>
    ''' Draws nothing; derived layers override it to paint their content.
    ''' </summary>
    Public Overridable Sub RenderLayer(ByVal rc As PortalLayeredImagePane.RenderContext) Implements IPortalLayeredImageLayer.RenderLayer
    End Sub

    Public Overridable ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As System.Collections.ArrayList Implements IPortalAdminableControl.GetAdminFieldList
        Get
            Dim result As New ArrayList

            ' Adds the Order field and sets the pane's option flags only when the item is
            ' adminable and this control is itself the pane.
            If PaneContext.Item.IsAdminable AndAlso PaneContext.Pane Is Me Then
                result.Add(New PortalField(PaneContext.Item, "Pane/Order", LayerOptionsOrder, 5, False, False))
                PortalPane.GetPortalPane(PaneContext.Pane).Options = PortalFieldTypes.PaneClass Or PortalFieldTypes.Security Or PortalFieldTypes.Name Or PortalFieldTypes.Title
            End If

            Return result
        End Get
    End Property

    Public Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
        ' Always reports that no admin changes are pending.
        Return False
    End Function

    Public Property ShowMode() As ISubLayoutPane.ShowModeTypes Implements ISubLayoutPane.ShowMode
        Get
            Return m_showMode
        End Get
        Set(ByVal Value As ISubLayoutPane.ShowModeTypes)
            m_showMode = Value
        End Set
    End Property

End Class
