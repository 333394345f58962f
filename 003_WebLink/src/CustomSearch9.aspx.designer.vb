Option Strict On
Option Explicit On


Partial Public Class CustomSearch9

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TheSearchRssLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheSearchRssLink As Global.WebLinkControls.SearchRssLink

    '''<summary>
    '''TopRightLinks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TopRightLinks As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''PrefsLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PrefsLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''HelpLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HelpLink As Global.WebLinkControls.HelpLink

    '''<summary>
    '''AboutLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AboutLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''LogoffLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LogoffLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''NavigationControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NavigationControl As Global.WebLinkControls.NavigationControl

    '''<summary>
    '''SearchDescriptionDiv control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SearchDescriptionDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''CustomSearch control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CustomSearch As Global.WebLinkControls.CustomSearch

    '''<summary>
    '''SearchResultsDiv control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SearchResultsDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''SearchResults control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SearchResults As Global.WebLinkControls.SearchResultsBrowser8

    '''<summary>
    '''TheSearchResultsBrowserGrid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheSearchResultsBrowserGrid As Global.WebLinkControls.SearchResultsBrowser

    '''<summary>
    '''PoweredByText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PoweredByText As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''mediaDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mediaDisplay As Global.WebLinkControls.MediaDisplay
End Class
