/*
 * Field-only holders for a color's ID, its default, an InheritID, and the CSS selector and
 * property pairs it targets.
 */
using System.Web;

namespace WebLinkDesigner.Themes
{
    public class ColorDefinition
    {
        public WebLinkColor ID;
        public string Default;
        public ColorCSSDefinition[] CssDefinitions;

        public WebLinkColor InheritID;
    }

    public class ColorCSSDefinition
    {
        public string Selector;
        public string PropertyName;
    }
}
