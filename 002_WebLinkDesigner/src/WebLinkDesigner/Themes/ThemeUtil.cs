using System;
using System.Collections.Generic;
using System.Text;
using System.Resources;
using System.Xml;
using System.Collections;
using WLConfigUtility;
using ColorDef = WebLinkDesigner.Themes.ColorDefinition;

namespace WebLinkDesigner.Themes
{
    /// <summary>
    /// Provides access to static web.css colors.  All properties and methods
    /// are static.
    /// </summary>
    public class ThemeUtil
    {
        /// <summary>
        /// File names below are relative to the virtual directory; image paths use Windows
        /// separators.
        /// </summary>
        internal const String WEBLINK_CSS_PATH = "styles.css";

        internal const String WEBLINK_CSS_TEMP_PATH = "WebLinkStyles_temp.css";
        internal const String MAIN_LOGO_PATH = "images\\LfWLlogo.gif";
        internal const String WELCOME_LOGO_PATH = "images\\WelcomeLogo.gif";
        internal const String BANNER_BACKGROUND_PATH = "images\\WelcomeSideBanner.gif";
        internal const String LOGIN_BACKGROUND_PATH = "images\\watermarkLogin.gif";
        internal const String LEFTPANEL_BACKGROUND_PATH = "images\\watermarkSideNav.gif";
        internal const String TOOLBAR_TILE_PATH = "images\\docTBbg.gif";
        
        /// <summary>
        /// Mark to the beginning of the WebLink Designer generated section of the 
        /// CSS file.  Anything defined should be placed at the end to guarantee
        /// the desired result.
        /// </summary>
        public const String GENERATEDCSS_BEGIN_MARKER = "/**== Begin WebLink Designer Generated Code ==**/";
        /// <summary>
        /// Designates the end of the generated CSS code
        /// </summary>
        public const String GENERATEDCSS_END_MARKER = "/**== End WebLink Designer Generated Code ==**/";

        /// <summary>
        /// Minimum header height in pixels; ThemeWriter lays pages out from max(logo height + 13,
        /// this).
        /// </summary>
        public const int WELCOME_LOGO_MIN_HEIGHT = 41;
        public const int MAIN_LOGO_MIN_HEIGHT = 41;
        public const int NAV_PLACEMENT_MIN_LEFT = 260;

        // The singleton instance of the ThemeUtil class.
        protected static ThemeUtil m_instance;

        // This mapping holds the definitions read in from the XML/Resource file
        protected static Dictionary<WebLinkColor, ColorDefinition> m_colormap;

        // Flag denoting wether or not colormap has been populated
        protected static bool m_loadedDefs;

        /// <summary>
        /// Initializes an instance of the ThemeUtil class.
        /// </summary>
        protected ThemeUtil()
        {
            // Resets the static flag so a new instance reloads definitions; in practice only the
            // singleton constructs one.
            m_loadedDefs = false;
        }

        /// <remarks>
        /// This class is a singleton and therefore follows the singleton design pattern
        /// It is not thread-safe at this time.
        /// </remarks>
        public static ThemeUtil Instance
        {
            get
            {
                // Lazy creation with no locking; two threads can each create an instance.
                if (m_instance == null)
                {
                    m_instance = new ThemeUtil();
                }
                return m_instance;
            }
        }

        /// <summary>
        /// Ensures ColorDefinitions have been loaded from xml and placed into
        /// the map.
        /// </summary>
        public void EnsureDefinitionsLoaded()
        {
            // Definitions load once per process; later edits to the resource are not seen.
            if (m_loadedDefs) return;

            LoadDefinitions();
        }

        /// <summary>
        /// Loads style color defintions from the XML file
        /// </summary>
        private void LoadDefinitions()
        {
            //Load the XML Document
            XmlDocument defs = new XmlDocument();
            // Definitions come from an embedded resource string, not from a file on disk.
            defs.LoadXml(WLWebDesigner.Resources.ColorDefinitions);

            // A fresh map replaces any previous one before parsing.
            m_colormap = new Dictionary<WebLinkColor, ColorDefinition>();

            //Read in the ColorDefinitions
            XmlNode colors = defs.SelectSingleNode("WebLink.ColorDefinitions/Colors");
            // A missing Colors node leaves an empty map but still marks loading as done.
            if (colors != null)
            {
                foreach (XmlNode colorNode in colors.ChildNodes)
                {
                    // A bad color node, such as an unknown ID or a duplicate ID that makes Add
                    // throw, is dropped on its own without stopping the others.
                    try
                    {
                        //Create ColorDefinition object
                        ColorDefinition cd = new ColorDefinition();
                        String idStr = XmlConfigHelper.GetAttributeValue(colorNode, "ID");
                        String defStr = XmlConfigHelper.GetAttributeValue(colorNode, "Default");
                        String inheritStr = XmlConfigHelper.GetAttributeValue(colorNode, "Inherit");
                        cd.ID = (WebLinkColor)Enum.Parse(typeof(WebLinkColor), idStr);
                        // An empty Default is stored as null, so an explicit empty value in the
                        // XML means no default.
                        cd.Default = String.IsNullOrEmpty(defStr) ? null : defStr;
                        // EMPTY marks a root color; GetInheritedColor stops there and uses its
                        // Default.
                        cd.InheritID = String.IsNullOrEmpty(inheritStr) ?
                            WebLinkColor.EMPTY : (WebLinkColor)Enum.Parse(typeof(WebLinkColor), inheritStr);

                        //Read CSS Definitions
                        ArrayList css = new ArrayList();
                        foreach (XmlNode cssNode in colorNode.ChildNodes)
                        {
                            ColorCSSDefinition cssDef = new ColorCSSDefinition();
                            cssDef.PropertyName = XmlConfigHelper.GetAttributeValue(cssNode, "Property");

                            //Build selector out of multiple nodes, if necessary,
                            //adding commas as separator.
                            StringBuilder selector = new StringBuilder();
                            Boolean first = true;
                            // Several selector nodes make a grouped selector, e.g. "a" and "b"
                            // give "a, b". ThemeReader matches that whole string, so the CSS must
                            // group them in the same order and spacing.
                            foreach (XmlNode selectorNode in cssNode.ChildNodes)
                            {
                                if (!first)
                                {
                                    selector.Append(", ");
                                }
                                else
                                {
                                    first = false;
                                }
                                selector.Append(selectorNode.InnerText);
                            }
                            cssDef.Selector = selector.ToString();
                            css.Add(cssDef);
                        }
                        cd.CssDefinitions = (ColorCSSDefinition[])css.ToArray(typeof(ColorCSSDefinition));
                        m_colormap.Add(cd.ID, cd);
                    }
                    catch (Exception)
                    {
                        //Just drop the color.
                    }
                }
            }
            // Set even when nodes were dropped, so a failed color is never retried.
            m_loadedDefs = true;
        }

        /// <summary>
        /// Gets the definition for the specified color
        /// </summary>
        /// <param name="color">Color to lookup definition for</param>
        /// <returns></returns>
        public ColorDefinition GetColorDefinition(WebLinkColor color)
        {
            EnsureDefinitionsLoaded();
            if (!m_colormap.ContainsKey(color))
                return null;
            return m_colormap[color];
        }

        /// <summary>
        /// Returns all of the defined color definitions
        /// </summary>
        /// <returns>List of color definitions</returns>
        public List<ColorDefinition> GetAllDefinedColors()
        {
            EnsureDefinitionsLoaded();
            // A copy is returned, so callers may change the list without touching the map.
            return new List<ColorDefinition>(m_colormap.Values);
        }

        /// <summary>
        /// Gets the default path for the specified image.
        /// </summary>
        /// <param name="image">Image path to retrieve</param>
        /// <returns>Default path for the image</returns>
        public String GetImagePath(WebLinkImage image)
        {
            // Unknown values give null; callers that combine paths with it must handle that.
            switch (image)
            {
                case WebLinkImage.MAIN_LOGO:
                    return MAIN_LOGO_PATH;
                case WebLinkImage.WELCOME_LOGO:
                    return WELCOME_LOGO_PATH;
                case WebLinkImage.BANNER_BACKGROUND:
                    return BANNER_BACKGROUND_PATH;
                case WebLinkImage.LOGIN_BACKGROUND:
                    return LOGIN_BACKGROUND_PATH;
                case WebLinkImage.LEFTPANEL_BACKGROUND:
                    return LEFTPANEL_BACKGROUND_PATH;
                case WebLinkImage.TOOLBAR_TILE:
                    return TOOLBAR_TILE_PATH;
                default:
                    return null;
            }
        }
    }
}
