''' <summary>
''' The wizard page a filename field opens to choose a file (the site's
''' Wizards/PortalFilenameWizardPage.ascx): the field hands it the current resource URL and the
''' file list parameters, and reads the chosen resource URL back when the wizard finishes.
''' </summary>
Public MustInherit Class PortalFilenameWizardPage
    Inherits System.Web.UI.UserControl
    Implements PortalWizard.IWizardPageUI

    Public MustOverride Property ResourceUrl() As String

    Public MustOverride Property Params() As FileListParams

    Public MustOverride ReadOnly Property WizardPage() As PortalWizard.WizardPage Implements PortalWizard.IWizardPageUI.WizardPage

End Class
