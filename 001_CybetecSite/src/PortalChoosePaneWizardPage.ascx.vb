' Lets a wizard step pick the class that a pane item inherits from. Recommended classes for the
' wizard's current pane item are wrapped as PaneTypeItem rows and bound to ClassGrid, with the
' current base class preselected. The show-all checkbox widens the list to recommendations of
' level zero or below. When the wizard raises Apply, the chosen row's data key becomes the item's
' InheritsFromName and the inheritance is reconnected. The grid is filled only on the first load
' and on checkbox changes; other postbacks keep the grid that view state restored.
Imports System
Imports System.Web.UI

Imports PortalWizard
Imports PortalItemHelper

Public Class PortalChoosePaneWizardPage
    Inherits System.Web.UI.UserControl
    Implements IWizardPageUI

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        ' Required by the Web Form Designer.
        '
        InitializeComponent()
    End Sub

    '<---- Manually Added Code ---->

#Region "Wizard Definitions"
    ''' <summary>
    ''' The wizard page object is created with this control, and the constructor hands it a back
    ''' reference, so both exist together for the control's lifetime.
    ''' </summary>
    Private WithEvents m_wizardPage As New WizardPage("Pane/Choose")
    ReadOnly Property WizardPage() As WizardPage Implements IWizardPageUI.WizardPage
        Get
            Return m_wizardPage
        End Get
    End Property

    Public Sub New()
        m_wizardPage.UIControl = Me
    End Sub
#End Region

    Private Sub WizardPage_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
    End Sub

    ''' <summary>
    ''' Rebuilds the grid's data source but does not bind it, so each caller must follow with
    ''' ClassGrid.DataBind().
    ''' </summary>
    Private Sub FillGrid()
        Dim classes As ICollection = Nothing
        Dim Dest As New ArrayList
        ' Cleared first so that no row stays selected when no recommendation matches the current
        ' base class.
        ClassGrid.SelectedIndex = -1
        If Not m_wizardPage.PaneItem Is Nothing Then
            classes = PortalItemHelper.ChooseRecommendedClasses(m_wizardPage.PaneItem)
        Else
            ' Without a pane item the grid gets an empty list, and the method returns before
            ' InheritsFromName is read from a null item.
            ClassGrid.DataSource = Dest
            Return
        End If

        Dim selClass As String = m_wizardPage.PaneItem.InheritsFromName
        Dim pos As Integer = 0
        ' pos counts only the rows actually added, so it matches the grid row index. Example:
        ' levels 2, 0, 1 with show-all off give rows for the first and third, and if the third
        ' matches, SelectedIndex becomes 1. If several rows match, the last one wins.
        For Each rec As ClassRecommendation In classes
            If (cbxShowAll.Checked) OrElse (rec.Level > 0) Then
                Dest.Add(New PaneTypeItem(rec))

                If rec.FullName = selClass Then
                    ClassGrid.SelectedIndex = pos
                End If
                pos = pos + 1
            End If
        Next
        ClassGrid.DataSource = Dest
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.EnableViewState = True
        ' The ViewState marker is missing only on the first request, so later postbacks keep the
        ' grid and its selection as view state restored them.
        If Me.ViewState("firsttime") Is Nothing Then
            FillGrid()
            ClassGrid.DataBind()
            Me.ViewState("firsttime") = False
        End If
    End Sub

    Private Sub cbxShowAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxShowAll.CheckedChanged
        FillGrid()
        ClassGrid.DataBind()
    End Sub

#Region "Wizard Implementation"
    ''' <summary>
    ''' If no row is selected, InheritsFromName keeps its earlier value, but ItemPaneClass is still
    ''' cleared and the inheritance is still reconnected.
    ''' </summary>
    Public Sub Apply(ByVal sender As Object, ByVal args As WizardPage.ApplyEventArgs) Handles m_wizardPage.Apply
        If Not m_wizardPage.PaneItem Is Nothing Then
            m_wizardPage.PaneItem.ItemPaneClass = Nothing
            If ClassGrid.SelectedIndex >= 0 Then
                m_wizardPage.PaneItem.InheritsFromName = CStr(ClassGrid.DataKeys(ClassGrid.SelectedIndex))
            End If
            ConnectInheritance(m_wizardPage.PaneItem, Inheritance.Self)
        End If
    End Sub

    ''' <summary>
    ''' Binding wrapper that exposes a recommendation's class item through plain properties the grid
    ''' columns can read.
    ''' </summary>
    Private Class PaneTypeItem
        Public Sub New(ByVal item As ClassRecommendation)
            m_item = item
        End Sub
        Public m_item As ClassRecommendation
        Public ReadOnly Property Name() As String
            Get
                Return m_item.ClassItem.ItemName
            End Get
        End Property

        Public ReadOnly Property Title() As String
            Get
                Return m_item.ClassItem.Title
            End Get
        End Property
        Public ReadOnly Property ImageUrl() As String
            Get
                Dim iconVal As String = m_item.ClassItem.Value("Icon")
                ' An empty Icon value falls back to the generic pane icon, so every row has an
                ' image.
                Return CType(IIf(iconVal <> "", iconVal, "Wizards/Icons/Pane-Generic.gif"), String)
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return m_item.ClassItem.Value("Description")
            End Get
        End Property

    End Class

#End Region


  End Class
