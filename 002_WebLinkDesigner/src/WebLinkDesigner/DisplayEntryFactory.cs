/*
 * Builds a DisplayEntry whose options start as the default settings object for its module type;
 * for a module type not in the switch, options stays null. The two-argument overload uses
 * SHOW_ALWAYS as the display mode.
 */
using System.Xml.XPath;

namespace WebLinkDesigner
{
    public class DisplayEntryFactory
    {
        public static DisplayEntry GetDisplayEntry(ModuleTypeEnum moduleType, string displayName, DisplayTypeEnum displayMode)
        {
            DisplayEntry entry = new DisplayEntry(moduleType, displayName, displayMode);

            // The parameterless options constructors supply the defaults, for example a
            // context-hits list of five with no thumbnail.
            switch (moduleType)
            {
                case ModuleTypeEnum.CONTEXT_HITS:
                    entry.options = new ContextHitsDisplayEntryOptions();
                    break;
                case ModuleTypeEnum.METADATA:
                    entry.options = new MetadataDisplayEntryOptions();
                    break;
                case ModuleTypeEnum.THUMBNAILS:
                    entry.options = new ThumbnailDisplayEntryOptions();
                    break;
                case ModuleTypeEnum.ENTRY_PROPERTIES:
                    entry.options = new EntryPropertiesDisplayEntryOptions();
                    break;
                case ModuleTypeEnum.USER_DEFINED:
                    entry.options = new UserPropertiesDisplayEntryOptions();
                    break;
            }
            return entry;
        }

        public static DisplayEntry GetDisplayEntry(ModuleTypeEnum moduleType, string displayName)
        {
            return GetDisplayEntry(moduleType, displayName, DisplayTypeEnum.SHOW_ALWAYS);
        }
    }
}
