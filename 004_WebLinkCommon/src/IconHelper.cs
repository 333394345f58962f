using System.Globalization;

namespace WebLinkCommon
{
    /// <summary>
    /// Icons of repository entries. A template colour is shown as one of a fixed set of colours:
    /// its index names the icon image (DocPage{index}.gif) and the CSS classes (DocTemplate{index},
    /// Folder{index}, ...); index 0 is the plain icon of an entry without template colour.
    /// </summary>
    public static class IconHelper
    {
        // Entry flag bits (the repository's entry flags column).
        private const uint ENTRY_FLAG_IS_FILE = 0x0010;
        private const uint ENTRY_FLAG_IS_RECORD_FOLDER = 0x0040;
        private const uint ENTRY_FLAG_IS_RECORD_SERIES = 0x0080;
        private const uint ENTRY_FLAG_IS_FOLDER = 0x0100;

        private const string IMAGE_FOLDER = "~/images/";

        /// <summary>
        /// The template colours, as 0xRRGGBB; colour index n is entry n - 1.
        /// </summary>
        private static readonly int[] s_palette = new int[]
        {
            0xC00000, // 1 red
            0xFF8000, // 2 orange
            0xFFD700, // 3 yellow
            0x008000, // 4 green
            0x00A0A0, // 5 teal
            0x0060FF, // 6 blue
            0x000080, // 7 navy
            0x800080, // 8 purple
            0xFF60C0, // 9 pink
            0x804000, // 10 brown
            0x808080, // 11 grey
            0x000000  // 12 black
        };

        /// <summary>
        /// The colour index of a template colour given as BGR (0x00BBGGRR): the nearest colour of
        /// the set. "0" when there is no template (templateId 0) or no colour (0).
        /// </summary>
        public static string GetTemplateColorIndex(uint bgrColor, int templateId)
        {
            return ColorIndex(bgrColor, templateId).ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// The image of an entry: folders, record folders and record series have their own images;
        /// documents DocPage{colour index}.gif. A shortcut to an entry without template colour
        /// shows the shortcut image.
        /// </summary>
        public static string GetPathToIcon(uint entryFlags, bool isShortcut, int templateColor, int templateId)
        {
            if ((entryFlags & ENTRY_FLAG_IS_RECORD_FOLDER) != 0)
            {
                return IMAGE_FOLDER + "recordFolder.gif";
            }
            if ((entryFlags & ENTRY_FLAG_IS_RECORD_SERIES) != 0)
            {
                return IMAGE_FOLDER + "RecordSeries.gif";
            }
            if ((entryFlags & ENTRY_FLAG_IS_FOLDER) != 0)
            {
                return IMAGE_FOLDER + "iFolderClosed.gif";
            }
            int index = ColorIndex(unchecked((uint)templateColor), templateId);
            if (isShortcut && index == 0)
            {
                return IMAGE_FOLDER + "EdocShortcut.gif";
            }
            return IMAGE_FOLDER + "DocPage" + index.ToString(CultureInfo.InvariantCulture) + ".gif";
        }

        private static int ColorIndex(uint bgrColor, int templateId)
        {
            if (templateId <= 0 || bgrColor == 0)
            {
                return 0;
            }
            int r = (int)(bgrColor & 0xFF);
            int g = (int)((bgrColor >> 8) & 0xFF);
            int b = (int)((bgrColor >> 16) & 0xFF);

            int best = 0;
            long bestDistance = long.MaxValue;
            for (int i = 0; i < s_palette.Length; i++)
            {
                int pr = (s_palette[i] >> 16) & 0xFF;
                int pg = (s_palette[i] >> 8) & 0xFF;
                int pb = s_palette[i] & 0xFF;
                long distance = (long)(r - pr) * (r - pr) + (long)(g - pg) * (g - pg) + (long)(b - pb) * (b - pb);
                if (distance < bestDistance)
                {
                    bestDistance = distance;
                    best = i + 1;
                }
            }
            return best;
        }
    }
}
