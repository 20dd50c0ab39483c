Imports System.Web.UI

''' <summary>
''' A pane over the data source its item's DataProvider names. Its sub-items whose panes are list
''' views (grid, calendar, group view) show the source's items, and it carries out the commands of
''' theirs that change the list: select, edit, add, cancel, save, delete and refresh. The notices
''' the source reports while it is built are shown above the views.
''' </summary>
<PortalPane.PortalPaneBlockType()> _
Public Class PortalListPane
    Inherits Control
    Implements IPortalItemControl, IPortalViewContainerPane, IPortalXMLRenderableControl, INamingContainer, ISubLayoutPane

    Private Shared m_xmlRendererHelper As New PortalXMLRendererControlHelper(PortalXMLRendererControlHelper.ModeFlags.Container)

    Private m_context As PortalData.DataContext
    Private m_collection As PortalData.DataCollection
    Private m_items As IList
    Private m_views As New ArrayList
    Private m_notices As New ArrayList

    Public Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    ''' <summary>
    ''' The show mode the pane's container hands down; the views are shown in it too.
    ''' </summary>
    Public Property ShowMode() As ISubLayoutPane.ShowModeTypes Implements ISubLayoutPane.ShowMode

    ''' <summary>
    ''' Set while a new item is filled in: it is made again on every postback until it is saved or
    ''' cancelled, so that the posted entries reach it.
    ''' </summary>
    Private Property Adding() As Boolean
        Get
            Return ViewState("Adding") = True
        End Get
        Set(ByVal Value As Boolean)
            ViewState("Adding") = Value
        End Set
    End Property

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' Built at Load, so the views exist before postback events are raised.
        MyBase.OnLoad(e)
        EnsureChildControls()
    End Sub

    ''' <summary>
    ''' The items of the data source, and the new item last when one is being added.
    ''' </summary>
    Private Sub LoadItems()
        m_notices.Clear()
        m_collection = PortalData.DataCollection.CreateCollection(PaneContext.Item, PaneContext, AddressOf OnReportError)
        If m_collection Is Nothing Then
            m_items = New ArrayList
        Else
            m_items = m_collection.Items
            If Adding Then m_items.Add(m_collection.CreateNewItemInLimbo(PaneContext, Nothing))
        End If
    End Sub

    Private Sub OnReportError(ByVal sender As Object, ByVal e As PortalItemErrorEventArgs)
        m_notices.Add(e.Notice)
    End Sub

    Protected Overrides Sub CreateChildControls()
        Controls.Clear()
        m_views.Clear()
        If PaneContext Is Nothing OrElse PaneContext.Item Is Nothing Then Return
        LoadItems()
        For Each notice As PortalNotice In m_notices
            Controls.Add(New PortalNoticeControl(notice, PaneContext))
        Next
        For Each child As IPortalItem In PaneContext.Item.Children(PortalItemState.Active)
            If child.IsAccessable AndAlso PortalItemHelper.ResolveItemPaneClass(child) <> "" Then
                Dim pane As New PortalPane(Me, New PortalData.DataContext(PaneContext, child, Nothing, Nothing), ShowMode, PortalFieldTypes.All)
                pane.ID = PortalHelper.PaneID("v", child)
                If TypeOf pane.SubPane Is IPortalListView Then
                    Dim view As IPortalListView = CType(pane.SubPane, IPortalListView)
                    view.Collection = m_items
                    AddHandler view.Command, AddressOf OnViewCommand
                    m_views.Add(view)
                End If
                Controls.Add(pane)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The commands a view passes on. The view is the one the command came from; its data item is
    ''' the row the command was given for.
    ''' </summary>
    Private Sub OnViewCommand(ByVal sender As Object, ByVal e As ICommandPane.CommandEventArgs)
        Dim view As IPortalListView = e.Context.CurrentView
        Dim item As IPortalItem = e.Context.DataItem
        If view Is Nothing Then Return
        Select Case e.CommandName
            Case "select"
                view.HighlightedItem = item
            Case "edit"
                view.EditingItem = item
            Case "add"
                If Not Adding Then
                    Adding = True
                    item = m_collection.CreateNewItemInLimbo(PaneContext, Nothing)
                    m_items.Add(item)
                    view.EditingItem = item
                End If
            Case "cancel"
                If Adding Then m_items.Remove(view.EditingItem)
                Adding = False
                view.EditingItem = Nothing
            Case "save"
                If Adding Then
                    m_collection.KeepNewItemFromLimbo(item)
                    item.Save()
                End If
                Adding = False
                view.EditingItem = Nothing
                Reload()
                Return
            Case "delete"
                item.Delete()
                Reload()
                Return
            Case "refresh"
                Reload()
                Return
            Case Else
                Return
        End Select
        view.DataBind()
    End Sub

    ''' <summary>
    ''' Reads the data source again for every view.
    ''' </summary>
    Private Sub Reload()
        LoadItems()
        For Each view As IPortalListView In m_views
            view.Collection = m_items
            view.DataBind()
        Next
    End Sub

    Public Sub RenderToXML(ByVal renderer As PortalXMLRenderer) Implements IPortalXMLRenderableControl.RenderToXML
        m_xmlRendererHelper.RenderToXML(renderer, PaneContext)
    End Sub

End Class
