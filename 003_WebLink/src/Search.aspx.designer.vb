Partial Public Class Search

    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TheSearchRssLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheSearchRssLink As Global.WebLinkControls.SearchRssLink

    '''<summary>
    '''SearchFormDiv control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SearchFormDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''QuickSearch control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents QuickSearch As Global.WebLinkControls.DocBrowserSearch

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
    '''TheLeftPanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheLeftPanel As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''TheSearchForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheSearchForm As Global.WebLinkControls.SearchForm

    '''<summary>
    '''RunButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RunButton As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''ResetButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ResetButton As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''TheSearchResultsBrowser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheSearchResultsBrowser As Global.WebLinkControls.SearchResultsBrowser8

    '''<summary>
    '''TheSearchResultsBrowserGrid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheSearchResultsBrowserGrid As Global.WebLinkControls.SearchResultsBrowser

    '''<summary>
    '''NoSearchRunDiv control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NoSearchRunDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''NoResultsYet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NoResultsYet As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''NoResultsYetExplanation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NoResultsYetExplanation As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ContextListRow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContextListRow As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''TheContextList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheContextList As Global.WebLinkControls.ContextList

    '''<summary>
    '''PoweredByText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PoweredByText As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''errScript control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents errScript As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ErrorControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ErrorControl As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''mediaDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mediaDisplay As Global.WebLinkControls.MediaDisplay
End Class
