Option Strict On
Option Explicit On


Partial Public Class _Error

    '''<summary>
    '''ErrorMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ErrorMsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ErrorMsg2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ErrorMsg2 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''BackToWelcomeDiv control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BackToWelcomeDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''SignOutDiv control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SignOutDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
