Option Strict On
Option Explicit On

Partial Public Class PortalGridViewLayoutWizardLayoutPage
    
    '''<summary>
    '''cbxFormat1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbxFormat1 As Global.System.Web.UI.WebControls.RadioButton
    
    '''<summary>
    '''cbxFormat2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbxFormat2 As Global.System.Web.UI.WebControls.RadioButton
End Class
