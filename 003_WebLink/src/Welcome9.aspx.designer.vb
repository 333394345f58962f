Option Strict On
Option Explicit On


Partial Public Class Welcome9

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''WelcomeIcon control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WelcomeIcon As Global.System.Web.UI.HtmlControls.HtmlImage

    '''<summary>
    '''NavigationControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NavigationControl As Global.WebLinkControls.NavigationControl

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
    '''HelpLink10 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HelpLink10 As Global.System.Web.UI.HtmlControls.HtmlAnchor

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
    '''WelcomePageMainContent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WelcomePageMainContent As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''WelcomeBanner control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WelcomeBanner As Global.System.Web.UI.HtmlControls.HtmlImage

    '''<summary>
    '''SearchFormDiv control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SearchFormDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Search control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Search As Global.WebLinkControls.SearchForm8

    '''<summary>
    '''SearchResultsDiv control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SearchResultsDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''TheSearchResults control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheSearchResults As Global.WebLinkControls.SearchResultsBrowser8

    '''<summary>
    '''TheSearchResultsBrowserGrid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheSearchResultsBrowserGrid As Global.WebLinkControls.SearchResultsBrowser

    '''<summary>
    '''Bookmarks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Bookmarks As Global.WebLinkControls.Bookmarks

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
