Option Strict On
Option Explicit On

Partial Public Class PortalTSPane

    '''<summary>
    '''TextMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TextMsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
