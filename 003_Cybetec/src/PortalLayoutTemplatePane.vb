' A user control that shows one contained portal item. It wraps the item in a PortalPane built
' with a child DataContext, hands the contained collection and show mode to that pane's sub-pane,
' and re-raises the sub-pane's repeater and command events as its own. Callers set PaneContext,
' ContainedItem, ContainedCollection and ShowMode before children are built. OnLoad builds them
' through EnsureChildControls, and DataBind, also reached through SubItemAdminChanged, discards
' the children and rebuilds them from the current property values.
Option Strict Off
Option Explicit On

Imports PortalData
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class PortalLayoutTemplatePane
    Inherits System.Web.UI.UserControl
    Implements IPortalItemControl, IPortalAdminableControl, IPortalAdminableContainer, ILayoutPane, ISubLayoutPane

    ''' <summary>
    ''' Parent context; CreateChildControls combines it with ContainedItem into a new DataContext
    ''' for the wrapped pane.
    ''' </summary>
    Private m_context As PortalData.DataContext
    ''' <summary>
    ''' Protected, so derived panes can read or replace these directly; nothing is built while the
    ''' item is Nothing.
    ''' </summary>
    Protected m_containedItem As IPortalItem
    Protected m_containedCollection As IList
    ''' <summary>
    ''' Passed both to the PortalPane constructor and to any sub-pane that implements
    ''' ISubLayoutPane.
    ''' </summary>
    Private m_showMode As ISubLayoutPane.ShowModeTypes = ISubLayoutPane.ShowModeTypes.SHOW_NORMAL


    ''' <summary>
    ''' Always reports no change for this control's own admin fields, unlike SubItemAdminChanged.
    ''' </summary>
    Public Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
        Return False
    End Function

    Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    Public Property ContainedItem() As IPortalItem
        Get
            Return m_containedItem
        End Get
        Set(ByVal Value As IPortalItem)
            m_containedItem = Value
        End Set
    End Property

    Public Property ContainedCollection() As IList
        Get
            Return m_containedCollection
        End Get
        Set(ByVal Value As IList)
            m_containedCollection = Value
        End Set
    End Property

    Public Property ShowMode() As ISubLayoutPane.ShowModeTypes Implements ISubLayoutPane.ShowMode
        Get
            Return m_showMode
        End Get
        Set(ByVal Value As ISubLayoutPane.ShowModeTypes)
            m_showMode = Value
        End Set
    End Property

    Public Event LayoutRepeaterItemCreated(ByVal sender As Object, ByVal args As ILayoutPane.LayoutRepeaterItemEventArgs) Implements ILayoutPane.LayoutRepeaterItemCreated
    Public Event LayoutRepeaterItemDataBound(ByVal sender As Object, ByVal args As ILayoutPane.LayoutRepeaterItemEventArgs) Implements ILayoutPane.LayoutRepeaterItemDataBound
    Public Event LayoutChanged(ByVal sender As Object, ByVal args As ILayoutPane.LayoutChangedEventArgs) Implements ILayoutPane.LayoutChanged
    Public Event NewLayoutItem(ByVal sender As Object, ByVal args As ILayoutPane.LayoutChangedEventArgs) Implements ILayoutPane.NewLayoutItem
    Public Event Command(ByVal sender As Object, ByVal e As ICommandPane.CommandEventArgs) Implements ILayoutPane.Command

    ''' <summary>
    ''' Forwards the sub-pane's data-bound event with the original sender kept.
    ''' </summary>
    Private Sub OnRepeaterItemDataBound(ByVal sender As Object, ByVal e As ILayoutPane.LayoutRepeaterItemEventArgs)
        RaiseEvent LayoutRepeaterItemDataBound(sender, e)
    End Sub

    ''' <summary>
    ''' Unlike the other relays, this one passes Me as sender, so handlers see this template pane
    ''' rather than the sub-pane.
    ''' </summary>
    Private Sub OnRepeaterItemCreated(ByVal sender As Object, ByVal e As ILayoutPane.LayoutRepeaterItemEventArgs)
        RaiseEvent LayoutRepeaterItemCreated(Me, e)
    End Sub

    Private Sub OnLayoutChanged(ByVal sender As Object, ByVal e As ILayoutPane.LayoutChangedEventArgs)
        RaiseEvent LayoutChanged(sender, e)
    End Sub

    Private Sub OnCommand(ByVal sender As Object, ByVal e As ICommandPane.CommandEventArgs)
        RaiseEvent Command(sender, e)
    End Sub

    ''' <summary>
    ''' Returns a new empty list on every read, and requires PaneContext and its Item to be set,
    ''' because both are dereferenced.
    ''' </summary>
    Public ReadOnly Property GetAdminFieldList(ByVal context As DataContext) As ArrayList Implements IPortalAdminableControl.GetAdminFieldList
        Get
            Dim ret As New ArrayList
            If Me.PaneContext.Item.IsAdminable Then
            End If

            Return ret
        End Get
    End Property


    Public ReadOnly Property GetSubItemAdminFieldList(ByVal item As IPortalItem, ByVal context As DataContext) As ArrayList Implements IPortalAdminableContainer.GetSubItemAdminFieldList
        Get
            Dim ret As New ArrayList
            If Me.PaneContext.Item.IsAdminable Then
            End If

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds only when a context with an item is present, but returns True in every case.
    ''' </summary>
    Public Function SubItemAdminChanged(ByVal item As IPortalItem) As Boolean Implements IPortalAdminableContainer.SubItemAdminChanged
        If Not Me.PaneContext Is Nothing AndAlso Not Me.PaneContext.Item Is Nothing Then

            Me.DataBind()
        End If

        Return True
    End Function


    ''' <summary>
    ''' Resetting ChildControlsCreated is what makes EnsureChildControls call CreateChildControls
    ''' again; without it, the call would skip the rebuild after the children were cleared.
    ''' </summary>
    Public Overrides Sub DataBind()
        PortalHelper.DisposeOfControls(Me)
        Me.ChildControlsCreated = False
        Me.EnsureChildControls()
    End Sub


    ''' <summary>
    ''' Builds the children before base OnLoad raises Load, so Load handlers find the sub-pane and
    ''' its event wiring already in place.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Me.EnsureChildControls()
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub CreateChildControls()
        If Not Me.ContainedItem Is Nothing Then
            PortalHelper.DisposeOfControls(Me)
            ' The child context pairs the parent context with the contained item and passes
            ' Nothing for the other two arguments; all field types are requested.
            Dim item As New PortalPane(Me, New PortalData.DataContext(Me.PaneContext, Me.ContainedItem, Nothing, Nothing), Me.ShowMode, PortalFieldTypes.All)

            Me.Controls.Add(item)
            ' These checks are independent, and every interface the sub-pane matches is handled; a
            ' PortalLayoutPane that is also an IPortalListView gets the collection through both
            ' setters.
            If TypeOf item.SubPane Is IPortalListView Then
                CType(item.SubPane, IPortalListView).Collection = Me.ContainedCollection
            End If
            If TypeOf item.SubPane Is PortalLayoutPane Then
                CType(item.SubPane, PortalLayoutPane).DataCollection = Me.ContainedCollection
            End If
            ' Handlers are attached on each build, to the sub-pane created in that build.
            If TypeOf item.SubPane Is ILayoutPane Then
                AddHandler CType(item.SubPane, ILayoutPane).LayoutRepeaterItemCreated, AddressOf OnRepeaterItemCreated
                AddHandler CType(item.SubPane, ILayoutPane).LayoutRepeaterItemDataBound, AddressOf OnRepeaterItemDataBound
                AddHandler CType(item.SubPane, ILayoutPane).Command, AddressOf OnCommand
            End If
            ' Sets again on the sub-pane the show mode already given to the PortalPane
            ' constructor.
            If TypeOf item.SubPane Is ISubLayoutPane Then
                CType(item.SubPane, ISubLayoutPane).ShowMode = Me.ShowMode
            End If
            If TypeOf item.SubPane Is ICommandPane Then
                AddHandler CType(item.SubPane, ICommandPane).Command, AddressOf OnCommand
            End If
        End If


    End Sub
End Class
