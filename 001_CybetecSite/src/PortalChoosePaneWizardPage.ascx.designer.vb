Option Strict On
Option Explicit On

Partial Public Class PortalChoosePaneWizardPage

    '''<summary>
    '''ClassGrid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ClassGrid As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''cbxShowAll control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbxShowAll As Global.System.Web.UI.WebControls.CheckBox
End Class
