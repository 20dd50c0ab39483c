' Chooses a horizontal or vertical layout for a grid view pane with two checkboxes. The first load
' checks the box that matches the pane item's "LayoutFormat", and Apply writes the chosen format
' into the item being applied.
Imports PortalWizard

Public Class PortalGridViewLayoutWizardLayoutPage
    Inherits System.Web.UI.UserControl
    Implements IWizardPageUI

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Sub New()
        m_wizardPage.UIControl = Me
    End Sub

    Private WithEvents m_wizardPage As New WizardPage("List/Format")

    Public ReadOnly Property WizardPage() As WizardPage Implements IWizardPageUI.WizardPage
        Get
            Return m_wizardPage
        End Get
    End Property

    Public Function GetSelectedFormat() As String
        ' cbxFormat1 is tested first, so it wins if both boxes are checked, and "Horizontal" is
        ' also returned when neither is checked.
        If cbxFormat1.Checked Then
            Return "Horizontal"
        End If

        If cbxFormat2.Checked Then
            Return "Vertical"
        End If

        Return "Horizontal"
    End Function

    Public Sub Apply(ByVal sender As Object, ByVal args As WizardPage.ApplyEventArgs) Handles m_wizardPage.Apply
        ' The format is written to args.ApplyToItem, while Page_Load reads it from the step's own
        ' PaneItem.
        args.ApplyToItem.Value("LayoutFormat") = Me.GetSelectedFormat()
    End Sub

    Private Sub WizardPage_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.EnableViewState = True
        If Me.ViewState("firsttime") Is Nothing Then

            Dim layoutFormat As String = Me.WizardPage.PaneItem.Value("LayoutFormat")

            ' Any stored value other than "Vertical" leaves the horizontal box checked, matching
            ' the default in GetSelectedFormat.
            If layoutFormat = "Horizontal" Then
                cbxFormat1.Checked = True
            ElseIf layoutFormat = "Vertical" Then
                cbxFormat2.Checked = True
            Else
                cbxFormat1.Checked = True
            End If

            ' Marks the page as initialized in ViewState, so later postbacks keep the user's
            ' checkbox choice.
            Me.ViewState("firsttime") = False
        End If
    End Sub
End Class
