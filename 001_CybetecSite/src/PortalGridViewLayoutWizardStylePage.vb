Imports PortalWizard
Imports Cybetec.Core
Imports Cybetec.Framework

''' <summary>
''' The layout page implements the wizard page interface. 
''' </summary>
Public Class PortalGridViewLayoutWizardStylePage
    Inherits System.Web.UI.UserControl
    Implements PortalWizard.IWizardPageUI

    Protected WithEvents PHPaneBorderStyle As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents PHPaneStyle As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents PHHeadingSurroundStyle As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents PHFieldSurroundStyle As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents PHSelectedSurroundStyle As System.Web.UI.WebControls.PlaceHolder
    ''' <summary>
    ''' Holds every field made by CreateField. Apply writes each one into the target item, so the
    ''' list must be refilled on every request.
    ''' </summary>
    Private fieldlist As New ArrayList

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
        Me.m_wizardPage = New PortalWizard.WizardPage("List/Format")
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
        Dim di As PortalFieldBase


        ' Each field is pointed at the item being applied, and Update then stores its current
        ' choice there.
        For Each di In fieldlist
            di.Item = args.ApplyToItem
            di.Update()
        Next

    End Sub

#End Region

    Private Sub WizardPage_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init

    End Sub

    ''' <summary>
    ''' CreateStyleChoice fills rc with the fields it makes. Each field's control is added under
    ''' parentCtrl and the field is kept for Apply.
    ''' </summary>
    Private Function CreateField(ByVal parentCtrl As System.Web.UI.Control, ByVal setting As String, ByVal styletype As PortalStyleThemeComponent) As PortalFieldChoice
        Dim ss As PortalStyles = PortalHelper.Site(Me).Styles
        Dim Context As New PortalData.DataContext(PortalHelper.PaneContext(Me), m_wizardPage.PaneItem, Nothing, Nothing)

        Dim rc As New ArrayList
        Dim ctl As PortalFieldChoice = ss.CreateStyleChoice(rc, m_wizardPage.PaneItem, styletype, setting, Nothing, Context)
        Dim di As PortalFieldBase

        For Each di In rc
            parentCtrl.Controls.Add(di.CreateControl(Page, False))
            fieldlist.Add(di)
        Next

        Return ctl

    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' do once ...
        Me.EnableViewState = True

        ' The fields are created on every Load, postbacks included. Dynamic controls must be
        ' re-added on each request or their posted values are lost.
        CreateField(Me.PHPaneStyle, "PaneStyle", PortalStyleThemeComponent.Pane)

        CreateField(Me.PHPaneBorderStyle, "PaneBorderStyle", PortalStyleThemeComponent.Border)

        ' The three surround styles use the Pane component, the same as PaneStyle.
        CreateField(Me.PHFieldSurroundStyle, "FieldSurroundStyle", PortalStyleThemeComponent.Pane)

        CreateField(Me.PHSelectedSurroundStyle, "SelectedSurroundStyle", PortalStyleThemeComponent.Pane)

        CreateField(Me.PHHeadingSurroundStyle, "HeadingSurroundStyle", PortalStyleThemeComponent.Pane)

        Dim di As PortalFieldBase

        ' Binding happens only on the first request. Later requests keep the user's posted choice
        ' instead of resetting it to the item's stored style.
        If Me.ViewState("firsttime") Is Nothing Then
            For Each di In fieldlist
                di.DataBind()
            Next
            Me.ViewState("firsttime") = False
        End If


    End Sub

End Class
