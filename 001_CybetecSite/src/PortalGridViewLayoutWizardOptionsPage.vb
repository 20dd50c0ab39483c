Imports PortalWizard
Imports Cybetec.Core
Imports Cybetec.Framework

''' <summary>
''' The layout page implements the wizard page interface. 
''' </summary>
Public Class PortalGridViewLayoutWizardOptionsPage
    Inherits System.Web.UI.UserControl
    Implements PortalWizard.IWizardPageUI

    Protected WithEvents cbxHeadings As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxEditLeft As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxEditRight As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxSelectLeft As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxSelectRight As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxDeleteLeft As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxDeleteRight As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtPageSize As System.Web.UI.WebControls.TextBox

    Protected WithEvents cbxAddHeader As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxAddFooter As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxNextPrevHeader As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxNextPrevFooter As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxFirstLastHeader As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxFirstLastFooter As System.Web.UI.WebControls.CheckBox
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The wizard page keeps a reference back to this control so the wizard can reach the UI for
    ''' this page.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        'Create the wizard page object. 
        Me.m_wizardPage = New PortalWizard.WizardPage("List/Options")
        Me.m_wizardPage.UIControl = Me
    End Sub

#Region "IWizardPageUI Implementation"


    'This define the member of the IWizardPageUI Interface. 
    'This is the Wizards page object for this ui control. 
    Private WithEvents m_wizardPage As PortalWizard.WizardPage
    ReadOnly Property WizardPage() As PortalWizard.WizardPage Implements PortalWizard.IWizardPageUI.WizardPage
        Get
            Return m_wizardPage
        End Get
    End Property

    'This method will be called if the user chooses to finsh the wizard. 
    'Note: This method will be exceuted after the handlers for the finish 
    'command of the wizard are called. See the wizard for this logic. 
    Public Sub Apply(ByVal sender As Object, ByVal args As PortalWizard.WizardPage.ApplyEventArgs) Handles m_wizardPage.Apply
        ' update this form to the item paramaters ...
        LoadValues()

        ' data elements
        args.ApplyToItem.ItemSettings.SetSetting("Headings", cbxHeadings.Checked)
        args.ApplyToItem.ItemSettings.SetSetting("EditLeft", cbxEditLeft.Checked)
        args.ApplyToItem.ItemSettings.SetSetting("EditRight", cbxEditRight.Checked)

        args.ApplyToItem.ItemSettings.SetSetting("SelectLeft", cbxSelectLeft.Checked)
        args.ApplyToItem.ItemSettings.SetSetting("SelectRight", cbxSelectRight.Checked)
        args.ApplyToItem.ItemSettings.SetSetting("DeleteLeft", cbxDeleteLeft.Checked)
        args.ApplyToItem.ItemSettings.SetSetting("DeleteRight", cbxDeleteRight.Checked)

        args.ApplyToItem.ItemSettings.SetSetting("NextPrevPageHeader", cbxNextPrevHeader.Checked)
        args.ApplyToItem.ItemSettings.SetSetting("NextPrevPageFooter", cbxNextPrevFooter.Checked)

        args.ApplyToItem.ItemSettings.SetSetting("AddHeader", cbxAddHeader.Checked)
        args.ApplyToItem.ItemSettings.SetSetting("AddFooter", cbxAddFooter.Checked)

        ' 15 is the fallback passed with the text and matches the horizontal default in
        ' LoadValues.
        args.ApplyToItem.ItemSettings.SetSetting("PageSize", PortalHelper.SafeCInt(txtPageSize.Text, 15))

        ' show headers and footers

        ' if horizial then don't wrap headers on left header ....
        args.ApplyToItem.ItemSettings.SetSetting("ShowHeader", cbxNextPrevHeader.Checked Or cbxAddHeader.Checked Or (cbxHeadings.Checked And (args.ApplyToItem.Value("LayoutFormat") <> "Vertical")))
        ' ShowHeader above is true when the pager or an added row is in the header. Headings also
        ' count, but only when the item's LayoutFormat is not "Vertical": with headings checked, a
        ' vertical layout and no header options, it is False. ShowFooter depends only on the
        ' footer pager and the added footer row.
        args.ApplyToItem.ItemSettings.SetSetting("ShowFooter", cbxNextPrevFooter.Checked Or cbxAddFooter.Checked)


        ' now rebuild all
        PortalGridView.AutoCreateFields(args.ApplyToItem)

    End Sub

#End Region


    ''' <summary>
    ''' Called from both Show and Apply. If the page was never shown, Apply still loads the stored
    ''' or default values first, so an unvisited page does not write back empty checkboxes.
    ''' </summary>
    Public Sub LoadValues()

        ' Values are read from the item only once. Later Show or Apply calls keep what the user
        ' has posted back instead of reloading the item's values over it.
        If Me.ViewState("firsttime") Is Nothing Then
            Dim format As String = "Horizontal"
            ' The format stays "Horizontal" unless some wizard page's control derives from the
            ' layout page type. IsSubclassOf matches only derived types, not that class itself.
            Dim uiControlType As Type = Type.GetType("Cybetec.Site.PortalGridViewLayoutWizardLayoutPage")
            For Each pge As PortalWizard.WizardPage In m_wizardPage.Wizard.WizardPages
                If pge.UIControl.GetType.IsSubclassOf(uiControlType) Then
                    format = CType(pge.UIControl, PortalGridViewLayoutWizardLayoutPage).GetSelectedFormat()
                End If
            Next

            ' The second argument is the default used when the item has no value. A new list
            ' starts with headings, edit on the left, delete on the right, and the pager and added
            ' row in the footer.
            cbxHeadings.Checked = PortalHelper.SafeCBool(m_wizardPage.PaneItem.Value("Headings"), True)
            cbxEditLeft.Checked = PortalHelper.SafeCBool(m_wizardPage.PaneItem.Value("EditLeft"), True)
            cbxEditRight.Checked = PortalHelper.SafeCBool(m_wizardPage.PaneItem.Value("EditRight"), False)

            cbxSelectLeft.Checked = PortalHelper.SafeCBool(m_wizardPage.PaneItem.Value("SelectLeft"), False)
            cbxSelectRight.Checked = PortalHelper.SafeCBool(m_wizardPage.PaneItem.Value("SelectRight"), False)
            cbxDeleteLeft.Checked = PortalHelper.SafeCBool(m_wizardPage.PaneItem.Value("DeleteLeft"), False)
            cbxDeleteRight.Checked = PortalHelper.SafeCBool(m_wizardPage.PaneItem.Value("DeleteRight"), True)

            cbxNextPrevHeader.Checked = PortalHelper.SafeCBool(m_wizardPage.PaneItem.Value("NextPrevPageHeader"), False)
            cbxNextPrevFooter.Checked = PortalHelper.SafeCBool(m_wizardPage.PaneItem.Value("NextPrevPageFooter"), True)

            cbxAddHeader.Checked = PortalHelper.SafeCBool(m_wizardPage.PaneItem.Value("AddHeader"), False)
            cbxAddFooter.Checked = PortalHelper.SafeCBool(m_wizardPage.PaneItem.Value("AddFooter"), True)

            ' A vertical layout defaults to 1 item per page and a horizontal one to 15. For
            ' example, a new vertical list gets page size 1.
            txtPageSize.Text = PortalHelper.SafeCInt(m_wizardPage.PaneItem.Value("PageSize"), IIf(format = "Vertical", 1, 15))

            Me.ViewState("firsttime") = False
        End If

    End Sub

    Private Sub WizardPage_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The firsttime flag lives in ViewState. With it off, LoadValues would reload from the
        ' item on every request and drop the user's changes.
        Me.EnableViewState = True
    End Sub

    'Handles the Show event from the wizard. 
    Private Sub m_wizardPage_Show(ByVal sender As Object, ByVal args As System.EventArgs) Handles m_wizardPage.Show
        ' load the values from this form to the page ...
        LoadValues()

    End Sub

End Class
