Option Strict On
Option Explicit On


Partial Public Class DocViewer

    '''<summary>
    '''docPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents docPage As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''mediaDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mediaDisplay As Global.WebLinkControls.MediaDisplay

    '''<summary>
    '''CrawlerPreRender control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CrawlerPreRender As Global.WebLinkControls.CrawlerPreRender
End Class
