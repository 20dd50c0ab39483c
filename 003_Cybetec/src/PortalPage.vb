Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' The pane of a page and of a site frame: the item's panes laid out as a PortalLayoutPane lays
''' them out. As the site frame it leaves the site's pages out of the layout, since the site puts
''' the current page into SitePageContainer, below the layout; the tab container the site uses is
''' the first one among the frame's panes. It sits in an update panel, which the site updates on
''' each load, so an asynchronous postback shows the page it loads.
''' </summary>
<PortalPane.PortalAjaxUpdatePane()> _
Public Class PortalPage
    Inherits PortalLayoutPane
    Implements IPortalFrame

    Private m_pageContainer As PlaceHolder
    Private m_pageName As String

    ''' <summary>
    ''' The title of the page the frame shows.
    ''' </summary>
    Public Property PageName() As String Implements IPortalFrame.PageName
        Get
            Return m_pageName
        End Get
        Set(ByVal Value As String)
            m_pageName = Value
        End Set
    End Property

    Public ReadOnly Property SitePageContainer() As Control Implements IPortalFrame.SitePageContainer
        Get
            EnsureChildControls()
            Return m_pageContainer
        End Get
    End Property

    Public ReadOnly Property SiteTabContainer() As IPortalTabContainer Implements IPortalFrame.SiteTabContainer
        Get
            EnsureChildControls()
            Return FindTabContainer(Me)
        End Get
    End Property

    Private Shared Function FindTabContainer(ByVal ctrl As Control) As IPortalTabContainer
        For Each child As Control In ctrl.Controls
            If TypeOf child Is IPortalTabContainer Then Return CType(child, IPortalTabContainer)
            Dim found As IPortalTabContainer = FindTabContainer(child)
            If Not found Is Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the layout again, e.g. in the show mode set since.
    ''' </summary>
    Public Sub CreateChildLayout()
        RebuildLayout()
    End Sub

    Protected Overrides Function LayoutItems() As ArrayList
        Dim items As ArrayList = MyBase.LayoutItems()
        For i As Integer = items.Count - 1 To 0 Step -1
            If PortalItemHelper.GetSubType(CType(items(i), IPortalItem)) = "Page" Then items.RemoveAt(i)
        Next
        Return items
    End Function

    ''' <summary>
    ''' A page has no place in the frame's layout.
    ''' </summary>
    Public Overrides ReadOnly Property GetSubItemAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext) As ArrayList
        Get
            If PortalItemHelper.GetSubType(item) = "Page" Then Return New ArrayList
            Return MyBase.GetSubItemAdminFieldList(item, context)
        End Get
    End Property

    ''' <summary>
    ''' A changed page is left to its own pane to build again.
    ''' </summary>
    Public Overrides Function SubItemAdminChanged(ByVal item As IPortalItem) As Boolean
        If PortalItemHelper.GetSubType(item) = "Page" Then Return False
        Return MyBase.SubItemAdminChanged(item)
    End Function

    Protected Overrides Sub CreateChildControls()
        MyBase.CreateChildControls()
        If m_pageContainer Is Nothing Then
            m_pageContainer = New PlaceHolder
            m_pageContainer.ID = "pg"
        End If
        Controls.Add(m_pageContainer)
    End Sub

    ''' <summary>
    ''' The page the site put in the container stays there.
    ''' </summary>
    Protected Overrides Sub RebuildLayout()
        If Not m_pageContainer Is Nothing Then Controls.Remove(m_pageContainer)
        MyBase.RebuildLayout()
    End Sub

End Class
