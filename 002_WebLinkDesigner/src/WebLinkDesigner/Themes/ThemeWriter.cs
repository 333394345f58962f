using System;
using System.Collections.Generic;
using System.Text;
using System.IO;

namespace WebLinkDesigner.Themes
{
    /// <summary>
    /// Builds the css string from the theme.
    /// </summary>
    internal class ThemeWriter
    {
        private WebLinkTheme m_theme;
        private String m_path;

        public ThemeWriter(WebLinkTheme theme, String parentDir)
        {
            m_theme = theme;
            m_path = parentDir;
        }

        /// <summary>
        /// Generates the CSS necessary to represent the customization in the CSS
        /// string
        /// </summary>
        /// <returns>A CSS string representing the passed theme</returns>
        public String BuildCSS()
        {
            StringBuilder css = new StringBuilder();
            ThemeUtil themeUtil = ThemeUtil.Instance;

            // Markers enclose everything written, so ReplaceGeneratedCss and ThemeReader can find
            // this section again.
            css.AppendLine(ThemeUtil.GENERATEDCSS_BEGIN_MARKER);

            //Build color CSS
            try
            {
                foreach (WebLinkColor color in Enum.GetValues(typeof(WebLinkColor)))
                {
                    // EMPTY is only the no-parent marker and has no CSS.
                    if (color == WebLinkColor.EMPTY) continue;

                    Boolean inherited = false;
                    String value = m_theme.GetColor(color);
                    ColorDefinition def = themeUtil.GetColorDefinition(color);

                    // A null theme value means inherit. The resolved parent value is written with
                    // an INHERIT comment so ThemeReader can restore the null.
                    if (value == null)
                    {
                        inherited = true;
                        value = m_theme.GetInheritedColor(color);
                    }

                    // Colors with no value anywhere in their chain, or no definition, produce no
                    // rule.
                    if (String.IsNullOrEmpty(value) || def == null)
                        continue;

                    foreach (ColorCSSDefinition cssDef in def.CssDefinitions)
                    {
                        css.AppendLine(cssDef.Selector);
                        css.AppendLine("{");
                        css.Append("\t");
                        if (inherited)
                            css.Append("/* INHERIT */ ");
                        css.AppendFormat("{0}: {1};", cssDef.PropertyName, value);
                        css.AppendLine("");
                        css.AppendLine("}");
                    }

                }
            }
            catch (Exception)
            {
            }

            //Build page layout
            try
            {
                // Header is the logo height plus 13px, but at least 41; e.g. a 60px logo gives
                // 73px, and the browse and document pages sit 48px lower at 121px.
                int headerHeight = Math.Max(m_theme.GetImageHeight(WebLinkImage.MAIN_LOGO) + 13,
                    ThemeUtil.MAIN_LOGO_MIN_HEIGHT);

                //Search Results Page
                m_theme.AddCustomCSS(".SearchPageMainContent", "top", headerHeight.ToString() + "px");

                //Browse Page
                m_theme.AddCustomCSS(".browseMain", "top", (headerHeight + 48).ToString() + "px");

                //Search Page
                m_theme.AddCustomCSS(".searchMain", "top", headerHeight.ToString() + "px");

                //Document Page
                m_theme.AddCustomCSS(".docViewerMain", "top", (headerHeight + 48).ToString() + "px" );

                // LF doc link logo container
                m_theme.AddCustomCSS(".brand", "height", headerHeight.ToString() + "px");
            }
            catch (Exception)
            {
            }

            //Build custom CSS
            foreach (String customCss in m_theme.GetCustomCSS())
            {
                // Custom rules come after the color rules so that, as later rules, they take
                // precedence.
                css.AppendLine(customCss);
            }

            css.AppendLine(ThemeUtil.GENERATEDCSS_END_MARKER);

            return css.ToString();
        }

        /// <summary>
        /// Replaces the generated CSS section in the file with CSS representing
        /// the theme.
        /// </summary>
        /// <returns>The complete CSS file, with the generated code replaced with
        /// code from the theme</returns>
        public String ReplaceGeneratedCss()
        {
            String preservedCss = "";
            // The existing file is read from the directory given to the constructor; if it is
            // missing, the result is just the generated section.
            String customCssPath = Path.Combine(m_path, "CustomWebLinkStyles.css");
            if (File.Exists(customCssPath))
            {
                preservedCss = File.ReadAllText(customCssPath);
            }

            String generatedCss = BuildCSS();

            int start = preservedCss.IndexOf(ThemeUtil.GENERATEDCSS_BEGIN_MARKER);
            if (start < 0)
            {
                // No begin marker means the generated section is appended after the existing
                // content.
                preservedCss = preservedCss + generatedCss;
            }
            else
            {
                // The end marker is searched only after the begin marker.
                int end = preservedCss.IndexOf(
                    ThemeUtil.GENERATEDCSS_END_MARKER,
                    start);
                
                //Eliminate existing css
                if (end < 0)
                {
                    //Badly formed or no ending tag.  Just append it to the end.
                    preservedCss = preservedCss.Remove(start);
                    // Without an end marker, everything from the begin marker onward is replaced.
                    preservedCss = preservedCss + generatedCss;
                }
                else
                {
                    //Replaces what's in the file with generatedCss
                    end += ThemeUtil.GENERATEDCSS_END_MARKER.Length;
                    // Trailing line breaks after the old end marker are left in place, after the
                    // new section.
                    preservedCss = preservedCss.Remove(start, end - start);
                    preservedCss = preservedCss.Insert(start, generatedCss);
                }
            }
            return preservedCss;
        }

        /// <summary>
        /// Method transfers images described in the theme to the appropriate WebLink
        /// directories.  Will overwrite Images.
        /// </summary>
        /// <param name="temp">If true, the images are simply transfered to *.temp.gif,
        /// otherwise, they are overwritten or created at the custom location.</param>
        private void TransferImages(Boolean temp)
        {
            ThemeUtil themeUtil = ThemeUtil.Instance;
            foreach (WebLinkImage result in Enum.GetValues(typeof(WebLinkImage)))
            {
                //create destination path
                String destinationPath = Path.Combine(m_path, themeUtil.GetImagePath(result));
                // With temp, "images\\X.gif" becomes "images\\X.gif.temp.gif".
                if (temp)
                {
                    destinationPath += ".temp.gif";
                }

                //Copy it, deleting the destination first.
                String src = m_theme.GetImagePath(result);
                // Skips images with no source and those already at the destination, so a file is
                // never deleted and then copied onto itself.
                if (src != null && !destinationPath.Equals(src, StringComparison.InvariantCultureIgnoreCase))
                {
                    // File.Copy without overwrite fails if the target exists, so the target is
                    // deleted first.
                    File.Delete(destinationPath);
                    File.Copy(src, destinationPath);
                }
            }
        }
    }
}
