Option Strict On
Option Explicit On


Partial Public Class About

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Line1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Line1 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Line2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Line2 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Line0 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Line0 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Line3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Line3 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Line4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Line4 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
