/*
 * Groups three enums used by display settings: visibility modes, entry properties that can be
 * shown, and module kinds.
 */
using System.Web;
using Obnevio.RepositoryAccess;

using System.CodeDom;
using System.Security.Permissions;

/******************************************************************************
Description:  Defines the different type of displays
******************************************************************************/
namespace WebLinkDesigner
{
    public enum DisplayTypeEnum
    {
        /// <summary>
        /// Values count up from this explicit 0, so SHOW_NONE is 2.
        /// </summary>
        SHOW_ALWAYS = 0,
        SHOW_MINIMIZED,
        SHOW_NONE
    }

    public enum EntryPropertiesEnum
    {
        SHOW_PAGE_COUNT = 0,
        SHOW_DOCUMENT_SIZE,
        SHOW_CREATION_DATE,
        SHOW_LAST_MODIFIED,
        SHOW_TEMPLATE
    }

    /// <summary>
    /// Implicit numbering gives CONTEXT_HITS 0 through USER_DEFINED 4.
    /// </summary>
    public enum ModuleTypeEnum
    {
        CONTEXT_HITS,
        THUMBNAILS,
        METADATA,
        ENTRY_PROPERTIES,
        USER_DEFINED
    }
}
