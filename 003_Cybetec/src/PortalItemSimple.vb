' Keeps an item's settings in a PortalItemSettingsSimple bound to this item and its children in a
' local list, leaving the rest to PortalItemBase. Children filters that list by state, and roles
' are stored as invariant-culture settings named PI_Role_ plus the role number.
Option Explicit On
Option Strict Off

Public Class PortalItemSimple
    Inherits PortalItemBase

    '- settings list
    Public m_itemSettings As PortalItemSettings = New PortalItemSettingsSimple(Me)

    '- child list
    Public m_children As New ArrayList()

#Region "Item"

    '- base item
    Public Sub New()
        MyBase.New(Nothing)
    End Sub

    '- item with reporitory
    Public Sub New(ByVal repository As IPortalItemRepository)
        MyBase.New(repository)
    End Sub

    '- item with reporitory, id and paremt
    Public Sub New(ByVal repository As IPortalItemRepository, ByVal ID As Integer, ByVal Index As Integer, ByVal Parent As IPortalItem)
        MyBase.New(repository)
        Me.m_itemID = ID
        Me.m_itemIndex = Index
        Me.m_itemParent = Parent
    End Sub

#End Region '- Item

#Region "Related Items"

    '- children
    Public Overrides ReadOnly Property Children(Optional ByVal itemstates As PortalItemState = PortalItemState.Active) As System.Collections.IList
        Get
            ' Filtered by the requested states; HasChildren below counts every child, so it can be
            ' True while this returns an empty list.
            Return FilterByState(Me.m_children, itemstates)
        End Get
    End Property

    Public Overrides ReadOnly Property HasChildren() As Boolean
        Get
            Return Me.m_children.Count > 0
        End Get
    End Property

#End Region '- Related Items

#Region "Attributes and Properties"

    '- settings
    Public Overrides ReadOnly Property ItemSettings() As IPortalItemSettings
        Get
            Return m_itemSettings
        End Get
    End Property

    '- roles indexed by role number (i)
    Public Overrides Property ItemRoles(ByVal which As Integer) As String
        Get
            Dim roles As String = ""
            ' Starts empty so a missing role reads as an empty string; the invariant culture keeps
            ' the key culture-free, for example PI_Role_2.
            Me.m_itemSettings.FindSetting("PI_Role_" & which.ToString(), roles, True, Globalization.CultureInfo.InvariantCulture)
            Return roles
        End Get
        Set(ByVal Value As String)
            Me.m_itemSettings.SetSetting("PI_Role_" & which.ToString(), Value, Globalization.CultureInfo.InvariantCulture)
        End Set
    End Property

#End Region '- Attributes and Properties

#Region "Save"

    Public Overrides Sub AttachChild(ByVal Item As IPortalItem)
        ' The local list is updated before the base class, so Children stays in step with attach
        ' and detach.
        Me.m_children.Add(Item)
        MyBase.AttachChild(Item)
    End Sub

    Public Overrides Sub DetachChild(ByVal Item As IPortalItem)
        Me.m_children.Remove(Item)
        MyBase.DetachChild(Item)
    End Sub

#End Region '- Save

End Class
