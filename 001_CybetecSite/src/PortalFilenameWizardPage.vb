' Lets a wizard step pick a file on the server through an embedded ServerFileList control. Each
' load hands the page's Params to the control. Only the first load also passes the resource URL
' and binds the list. Apply copies the control's chosen URL back into ResourceUrl, and clicking or
' uploading a file finishes the wizard at once.
Imports PortalWizard

Public Class PortalFilenameWizardPage
    Inherits Cybetec.PortalFilenameWizardPage
    Implements IWizardPageUI

    Protected WithEvents ServerFileListCtrl As Cybetec.Site.ServerFileList

    ' Implement PortalResourceWizardPage
    ' --------------------------------------------------
    Protected m_resourceUrl As String

    Public Overrides Property ResourceUrl() As String
        Get
            Return m_resourceUrl
        End Get
        Set(ByVal value As String)
            m_resourceUrl = value
        End Set
    End Property

    Private m_params As New FileListParams

    Public Overrides Property Params() As FileListParams
        Get
            Return m_params
        End Get
        Set(ByVal value As FileListParams)
            m_params = value
        End Set
    End Property

    ' Implement IWizardPageUI
    ' --------------------------------------------------
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Sub New()
        ' Field initializers run before this body, so m_wizardPage already exists here; setting
        ' UIControl links the wizard step back to this page.
        m_wizardPage.UIControl = Me
    End Sub

    ''' <summary>
    ''' WithEvents lets Apply below handle this step's Apply event.
    ''' </summary>
    Private WithEvents m_wizardPage As New WizardPage("Filename")

    Public Overrides ReadOnly Property WizardPage() As WizardPage
        Get
            Return m_wizardPage
        End Get
    End Property

    Private Sub WizardPage_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

    End Sub

    ''' <summary>
    ''' Params is pushed to the file list on every request, postbacks included, before the
    ''' first-load check.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        ServerFileListCtrl.Params = Params

        Me.EnableViewState = True
        ' ViewState persists across postbacks, so this block runs only on the first request and
        ' later postbacks skip the rebind.
        If Me.ViewState("firsttime") Is Nothing Then

            ' The stored URL is handed to the list only when the step has a pane item; the list is
            ' bound either way.
            If Not Me.WizardPage.PaneItem Is Nothing Then
                ServerFileListCtrl.ResourceUrl = ResourceUrl
            End If
            ServerFileListCtrl.DataBind()

            Me.ViewState("firsttime") = False
        End If
    End Sub

    Private Sub cbxShowAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Public Sub Apply(ByVal sender As Object, ByVal args As WizardPage.ApplyEventArgs) Handles m_wizardPage.Apply
        ' The URL the file list holds at apply time overwrites whatever ResourceUrl held before.
        ResourceUrl = ServerFileListCtrl.ResourceUrl
    End Sub

    Private Sub ServerFileListCtrl_FileClick(ByVal sender As Object, ByVal args As ServerFileList.FileEventArgs) Handles ServerFileListCtrl.FileClick
        ' Choosing a file ends the wizard right away instead of waiting for the user to press
        ' Finish.
        m_wizardPage.Wizard.OnFinish(Nothing, Nothing)
    End Sub

    Private Sub ServerFileListCtrl_FileUpload(ByVal sender As Object, ByVal args As ServerFileList.FileEventArgs) Handles ServerFileListCtrl.FileUpload
        m_wizardPage.Wizard.OnFinish(Nothing, Nothing)
    End Sub
End Class
