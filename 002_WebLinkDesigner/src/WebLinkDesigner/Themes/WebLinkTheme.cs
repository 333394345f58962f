using System;
using System.Collections.Generic;
using WebLinkDesigner.UserPrefs;
using System.IO;
using System.Drawing;
using WLConfigUtility;
using System.Collections.Specialized;

namespace WebLinkDesigner.Themes
{
    /// <summary>
    /// Class defines a WebLink theme: its colors, image paths, image dimensions
    /// and custom css.
    /// </summary>
    public class WebLinkTheme
    {
        // Customizations that have been set (from XML or otherwise)
        protected IDictionary<WebLinkColor, String> m_colors;

        // Images that have been added
        protected IDictionary<WebLinkImage, String> m_images;

        // Height of the images
        protected IDictionary<WebLinkImage, int> m_imageHeights;

        // Width of the images
        protected IDictionary<WebLinkImage, int> m_imageWidths;

        // StringCollection of custom css to apply
        protected StringCollection m_customCSS;

        // CustomizationHelper used to update paths
        protected CustomizationHelper m_customizationHelper;

        /// <summary>
        /// Initializes an instance of the WebLinkTheme class.
        /// </summary>
        /// <param name="customizationHelper">The CustomizationHelper class.  If this
        /// class is not available when fetch color/image functions are called, paths to the
        /// images will be either null or invalid, and colors will not be inherited, and will
        /// be null or default.</param>
        public WebLinkTheme(CustomizationHelper customizationHelper)
        {
            // Empty maps mean every color and image is unset until set or looked up.
            m_colors = new Dictionary<WebLinkColor,string>();
            m_images = new Dictionary<WebLinkImage,string>();
            m_imageHeights = new Dictionary<WebLinkImage, int>();
            m_imageWidths = new Dictionary<WebLinkImage, int>();
            m_customCSS = new StringCollection();
            m_customizationHelper = customizationHelper;
        }
      
        /// <summary>
        /// Sets the color value in the theme.  Pass null to cause theme to inherit
        /// color from defaults set in weblinkcustom.xml (if present and contains
        /// a default)
        /// </summary>
        /// <param name="color">Color Description</param>
        /// <param name="hexvalue">Hex value of color to set.</param>
        public void SetColor(WebLinkColor color, String hexvalue)
        {
            // A null value is kept as an explicit entry; GetColor returns null for it just as for
            // a missing one, and both mean inherit.
            m_colors[color] = hexvalue;
        }

        /// <summary>
        /// Returns the color value set in the theme, or null if it was never set.
        /// </summary>
        /// <param name="color"></param>
        /// <returns></returns>
        public String GetColor(WebLinkColor color)
        {
            if (!m_colors.ContainsKey(color))
            {
                return null;
            }
            return m_colors[color];
        }

        /// <summary>
        /// Returns the value of the parent color for the specified
        /// color.
        /// </summary>
        /// <param name="color">Color to return value for</param>
        /// <returns>Inherited color value</returns>
        public String GetInheritedColor(WebLinkColor color)
        {
            String value = GetColor(color);

            //Color is inherited, if it was never set.
            ThemeUtil themeUtil = ThemeUtil.Instance;
            ColorDefinition def = null;
            WebLinkColor colorToProcess = color;

            // Walks the InheritID chain until a color with a non-empty value is found. A cycle in
            // the definitions would loop forever.
            while (String.IsNullOrEmpty(value))
            {
                def = themeUtil.GetColorDefinition(colorToProcess);
                // A color with no definition cannot be resolved and gives null.
                if (def == null) return null; //Shouldn't happen

                colorToProcess = def.InheritID;
                // At a root color its definition Default is returned, which may be null.
                if (colorToProcess == WebLinkColor.EMPTY)
                    return def.Default;

                value = GetColor(colorToProcess);
            }

            return value;
        }

        /// <summary>
        /// Clears the custom css collection, allowing reuse of
        /// the theme without a new instance being created.
        /// </summary>
        public void ClearCustomCSS()
        {
            m_customCSS.Clear();
        }

        /// <summary>
        /// Collection containing custom css definitions
        /// </summary>
        /// <param name="cssRange"></param>
        public void AddCustomCSSRange(StringCollection cssRange)
        {
            foreach (String css in cssRange)
                m_customCSS.Add(css);
        }

        /// <summary>
        /// Adds an entry to the custom css collection of styles.
        /// </summary>
        /// <param name="selector">Name of selector to apply to</param>
        /// <param name="property">Name of property to apply</param>
        /// <param name="value">Value to set for property selector</param>
        public void AddCustomCSS(String selector, String property, String value)
        {
            // Braces are doubled for String.Format, e.g. (".brand","height","54px") gives ".brand
            // { height:54px; }".
            m_customCSS.Add(String.Format("{0} {{ {1}:{2}; }}", selector, property, value));
        }

        /// <summary>
        /// Gets the custom css out of collection
        /// </summary>
        /// <returns></returns>
        public StringCollection GetCustomCSS()
        {
            return m_customCSS;
        }

        /// <summary>
        /// Sets the image path in the theme.
        /// </summary>
        /// <param name="image">Image Description</param>
        /// <param name="path">Path to the image</param>
        public void SetImagePath(WebLinkImage image, String path)
        {
            // A path set here overrides the lookup in GetImagePath.
            m_images[image] = path;
        }

        /// <summary>
        /// Retrieves the path of the image.  If no path was set, the custom images
        /// directory is checked first, then the default images directory.
        /// </summary>
        /// <param name="image"></param>
        /// <returns></returns>
        public String GetImagePath(WebLinkImage image)
        {
            // The first lookup caches its result in m_images, so a custom image added later is not
            // noticed.
            if (!m_images.ContainsKey(image))
            {
                // first check for the WebLinkCustom images, then check for images directory
                string imagePath = "";
                string customImagePath = "";

                // Their image are saved as ../images/image.gif
                // Our images are saved as images/image.gif
                switch (image)
                {
                    case WebLinkImage.BANNER_BACKGROUND:
                        imagePath = Path.Combine(
                            m_customizationHelper.PathToCustomFiles,
                            "..",
                            "images/WelcomeSideBanner.gif");

                        customImagePath = Path.Combine(
                            m_customizationHelper.PathToCustomFiles,
                            "images",
                            "WelcomeSideBanner.gif");
                        break;
                    case WebLinkImage.LEFTPANEL_BACKGROUND:
                        imagePath = Path.Combine(
                            m_customizationHelper.PathToCustomFiles,
                            "..",
                            "images/WatermarkSideNav.gif");

                        customImagePath = Path.Combine(
                            m_customizationHelper.PathToCustomFiles,
                            "images",
                            "WatermarkSideNav.gif");
                        break;
                    case WebLinkImage.LOGIN_BACKGROUND:
                        imagePath = Path.Combine(
                            m_customizationHelper.PathToCustomFiles,
                            "..",
                            "images/WatermarkLogin.gif");

                        customImagePath = Path.Combine(
                            m_customizationHelper.PathToCustomFiles,
                            "images",
                            "WatermarkLogin.gif");
                        break;
                    case WebLinkImage.MAIN_LOGO:                        
                        imagePath = Path.Combine(
                            m_customizationHelper.PathToCustomFiles,
                            "..",
                            "images/LfWLLogo.gif");

                        customImagePath = Path.Combine(
                            m_customizationHelper.PathToCustomFiles,
                            "images",
                            "LfWLLogo.gif");
                        break;
                    case WebLinkImage.TOOLBAR_TILE:
                        imagePath = Path.Combine(
                            m_customizationHelper.PathToCustomFiles,
                            "..",
                            "images/docTBbg.gif");

                        customImagePath = Path.Combine(
                            m_customizationHelper.PathToCustomFiles,
                            "images",
                            "docTBbg.gif");
                        break;
                    case WebLinkImage.WELCOME_LOGO:
                        imagePath = Path.Combine(
                            m_customizationHelper.PathToCustomFiles,
                            "..",
                            "images/WelcomeLogo.gif");

                        customImagePath = Path.Combine(
                            m_customizationHelper.PathToCustomFiles,
                            "images",
                            "WelcomeLogo.gif");
                        break;
                }

                // A custom image is used when its file exists; otherwise the default path is used
                // without checking that it exists.
                if (File.Exists(customImagePath))
                {
                    m_images[image] = customImagePath;
                }
                else
                {
                    m_images[image] = imagePath;
                }                
            }
            return m_images[image];
        }

        /// <summary>
        /// Sets the dimensions for the image
        /// </summary>
        /// <param name="image">Image such as a Logo</param>
        /// <param name="height">Height</param>
        /// <param name="width">Width</param>
        /// <returns></returns>
        public void SetImageDimensions(WebLinkImage image, int height, int width)
        {
            // A height or width of 0 is stored but treated as not cached by the getters.
            m_imageHeights[image] = height;
            m_imageWidths[image] = width;
        }

        /// <summary>
        /// Retrieves the height of the image in pixels
        /// </summary>
        /// <param name="image"></param>
        /// <returns>The height of the image</returns>
        public int GetImageHeight(WebLinkImage image)
        {
            //Return a cached value
            if (m_imageHeights.ContainsKey(image) 
                && m_imageHeights[image]!=0)
                return m_imageHeights[image];

            // A logo marked blank in the customization settings counts as height 0, so the header
            // falls back to its minimum height.
            if ((image == WebLinkImage.MAIN_LOGO && m_customizationHelper.GetMainLogoBlank()) ||
                (image == WebLinkImage.WELCOME_LOGO && m_customizationHelper.GetWelcomeLogoBlank()))
                return 0;

            String path = GetImagePath(image);
            if (path == null) return 0;
            
            // The image file is opened each time; the measured size is not stored. A missing or
            // unreadable file makes FromFile throw.
            using (Image img = Image.FromFile(path))
            {
                if (img != null)
                    return img.Height;
                return 0;
            }
        }

        /// <summary>
        /// Retrieves the width of the image in pixels
        /// </summary>
        /// <param name="image"></param>
        /// <returns>The width of the image</returns>
        public int GetImageWidth(WebLinkImage image)
        {
            //Return a cached value
            if (m_imageWidths.ContainsKey(image)
                && m_imageWidths[image] != 0)
                return m_imageWidths[image];

            String path = GetImagePath(image);
            if (path == null) return 0;

            // Unlike height, width has no blank-logo check, so a blank logo still gets its file's
            // width.
            using (Image img = Image.FromFile(path))
            {
                if (img != null)
                    return img.Width;
                return 0;
            }
        }
    }
}
