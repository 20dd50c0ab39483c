Imports PortalWizard
Imports Cybetec.Core
Imports Cybetec.Framework

Imports System.Web.UI.WebControls

''' <summary>
''' The layout page implements the wizard page interface. 
''' </summary>
Public Class PortalGridViewLayoutWizardPreviewPage
    Inherits System.Web.UI.UserControl
    Implements PortalWizard.IWizardPageUI


    Protected WithEvents Mockup As System.Web.UI.WebControls.PlaceHolder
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

    Public Sub New()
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

        ' delete all fields and recreate with what was recorded on the layout page only ...
        PortalGridView.AutoCreateFields(args.ApplyToItem)

    End Sub

#End Region


    ''' <summary>
    ''' Builds a copy of the pane item in an in-memory repository and runs every wizard page's Apply
    ''' on that copy. The preview then shows the unsaved choices while the stored item is left
    ''' unchanged.
    ''' </summary>
    Public Sub BuildMockup()

        ' Currently does not work well ...
        ' create a pane copy and set values there instead ...
        ' this pane does not have a place in hierarchi and setting control values may attempt to store ...
        ' however there exists an attempt todo this already ....

        ' potential problem is the env will be missing ...

        Dim pn_fake As IPortalItemRepository = New PortalItemRepositoryMemory(m_wizardPage.PaneItem.ItemParent.Repository.SiteInfo)

        Dim pn As IPortalItem = New PortalItemSimple(pn_fake)

        ' ok create a fake collection

        Dim rc As New ArrayList
        Dim imp_rc As New ArrayList

        imp_rc.Add(m_wizardPage.PaneItem)


        ' make sure we are ok with the related repositories ... they shood be as the item is already there ...
        Dim rel_enu As IDictionaryEnumerator = m_wizardPage.PaneItem.ItemParent.Repository.RelatedRepositories.GetEnumerator()
        Dim rel_r As DictionaryEntry
        ' The related repositories are copied so the in-memory repository resolves the same
        ' references as the real one.
        While rel_enu.MoveNext()
            rel_r = rel_enu.Current
            pn_fake.RelatedRepositories.Add(CStr(rel_r.Key), rel_r.Value)
        End While

        ' Only one item is imported, so element 0 is its copy.
        pn = PortalItemHelper.ImportCopyWithChildren(pn, imp_rc, True)(0)
        pn.ItemRoles(0) = "Everyone"

        ' Each page writes its settings onto the copy. This includes this page, whose Apply
        ' rebuilds the fields.
        For Each wp As PortalWizard.WizardPage In m_wizardPage.Wizard.WizardPages
            wp.RaiseApplyEvent(pn)
        Next

        ' Ten empty entries make the grid draw ten rows of the layout without needing any data.
        rc.Add(Nothing)
        rc.Add(Nothing)
        rc.Add(Nothing)
        rc.Add(Nothing)
        rc.Add(Nothing)
        rc.Add(Nothing)
        rc.Add(Nothing)
        rc.Add(Nothing)
        rc.Add(Nothing)
        rc.Add(Nothing)


        Dim apane As New PortalPane(Me, New PortalData.DataContext(m_wizardPage.Wizard.PaneContext, pn, Nothing, Me))
        CType(apane.SubPane, PortalGridView).Collection = rc

        Dim imp_enu As IPortalItemEnumerator = pn.ItemChildren(eItemFilterScope.Fields).GetEnumerator()

        ' The mockup is rebuilt on every visible PreRender, so the previous one is disposed before
        ' the new one is added.
        PortalHelper.DisposeOfControls(Mockup)
        Mockup.Controls.Add(apane)

    End Sub

    'Handles the PreRender event of this control. 
    Private Sub Page_Prerender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' update this form ...
        If Me.Visible Then BuildMockup()
    End Sub

End Class
