/*
 * Names the colors and images a theme can set; both enums use implicit numbering from 0, so
 * inserting or reordering members shifts every later value.
 */
using System.CodeDom;
using System.Security.Permissions;

namespace WebLinkDesigner.Themes
{
    /// <summary>
    /// EMPTY takes 0, so a default-initialized WebLinkColor equals EMPTY.
    /// </summary>
    public enum WebLinkColor
    {
        EMPTY,
        GENERAL_BACKGROUND,
        WELCOME_BACKGROUND,
        SIDE_PANE_BACKGROUND,
        DIALOG_INNER_BACKGROUND,
        LOGIN_BACKGROUND,
        PREFERENCES_PANEL_BACKGROUND,
        SEARCH_RESULTS_BACKGROUND,
        OTHER_LT_BACKGROUND,
        GRID_BACKGROUND,
        ALTERNATE_ROW,
        GENERAL_TEXT,
        TEXTVIEW_TEXT,
        TOOLBAR_TEXT,
        GRID_TEXT,
        COLUMN_HEADER_COLOR,
        DIALOG_INNER_TEXT,
        SEARCH_RESULTS_TEXT,
        NAVIGATION_LINK,
        EMPHASIZED_SET,
        METADATA_PANE_EMPHASIZED,
        DIALOG_OUTER_TEXT,
        GENERAL_LINK,
        TOP_BAR,
        TOP_BAR_LINK,
        SECTION_BORDER,
        SIDE_PANEL_BORDER,
        DIALOG_BORDER,
        LOGIN_BORDER,
        GRID_BORDER,
        NAVIGATION_LOWER_BORDER,
        TOOLBAR_BORDER,
        OTHER_BORDER,
        /// <summary>
        /// Numbered 33, after the border entries rather than beside the other backgrounds.
        /// </summary>
        DIALOG_OUTER_BACKGROUND,
        SEARCH_SELECTOR,
        SEARCH_PANE_HEADER_FOOTER,
        TOOLBAR_BACKGROUND,
        COLUMN_HEADER_BACKGROUND,
        BROWSER_FOOTER,
        SEARCH_RESULTS_PAGER_BACKGROUND,
        GRID_SELECTION_HIGHLIGHT,
        THUMB_SELECTION_HIGHLIGHT,
        OTHER_HIGHLIGHT,
        SELECTION_EMPHASIS
    }

    ///<summary>
    /// Corresponds to the available images in Web Access
    ///</summary>    
    public enum WebLinkImage
    {
        /// <summary>
        /// MAIN_LOGO is 0, so a default WebLinkImage is MAIN_LOGO, since there is no empty member.
        /// </summary>
        MAIN_LOGO,
        WELCOME_LOGO,
        BANNER_BACKGROUND,
        LOGIN_BACKGROUND,
        LEFTPANEL_BACKGROUND,
        /// <summary>
        /// TOOLBAR_TILE is 5, the last of six images.
        /// </summary>
        TOOLBAR_TILE
    }
}
