Partial Public Class Search10

    '''<summary>
    '''searchPage Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents searchPage As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''mediaDisplay Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mediaDisplay As Global.WebLinkControls.MediaDisplay
End Class
