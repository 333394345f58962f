namespace WLWebDesigner
{
    using Obnevio.WebLink.Resources;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Web;
    using WebLinkDesigner.Themes;
    using WLConfigUtility;
    using WLWebDesigner.HttpHandlers;

    /// <summary>
    /// Handler for fetching and saving themes.
    /// </summary>
    public class ThemeService : BaseIHttpHandlerClass
    {
        /// <summary>
        /// Applies the given values to the customization directory. 
        /// </summary>
        /// <param name="colors">The basic color mappings. New values only need on entry even if the key repeats across many properties (SET endings).</param>
        /// <param name="images">The map of customization image names to the URL to apply.</param>
        /// <returns>The URL query string after setting all the settings.</returns>
        [WLWebMethod]
        public string SaveTheme(string vdirName, BasicColors colors, ThemeImages images, bool preview)
        {
            // The query string is built before the try. Only the preview branch adds to it.
            string result = this.GetQueryStringParams(vdirName);

            try
            {
                string accountId = this.GetAccountId();
                CustomizationHelper helper = null;

                if (preview)
                {
                    // A seven-character random directory holds the preview copy. Its name is
                    // appended to the returned query string and set as PreviewKey, so the caller
                    // can open that copy.
                    string dir = RandomString(7);
                    helper = new CustomizationHelper(accountId, dir, WLConfigHelper.UseWebStorage, vdirName);
                    result += "&preview=" + dir;
                    helper.PreviewKey = dir;
                }
                else
                {
                    helper = new CustomizationHelper(accountId, WLConfigHelper.UseWebStorage, vdirName);
                }
                
                LocalDataStore localDataStore = new LocalDataStore(accountId);
                WebLinkTheme theme = new WebLinkTheme(helper);
                CustomizationHelper currentHelper = null;
                // Only a web-storage preview needs the live customization. The preview directory
                // starts empty, so every image the request leaves unchanged has to be copied from
                // the current settings. Otherwise currentHelper stays null and unchanged images
                // are left alone.
                if(WLConfigHelper.UseWebStorage && preview)
                {
                    currentHelper = new CustomizationHelper(accountId, WLConfigHelper.UseWebStorage, vdirName);
                }

                // if we need to make changes to files, do them now
                if (images.mainLogo.url.StartsWith("data:"))
                {
                    helper.SetMainLogo(this.FileFromBase64String(images.mainLogo.url, localDataStore));
                }
                else if (images.mainLogo.url.Equals("images/LfWLLogo.gif"))
                {
                    helper.ResetMainLogo();
                }
                else if(currentHelper != null)
                {
                    helper.SetMainLogo(currentHelper.GetMainLogoLocalPath());
                }

                if (images.welcomeLogo.url.StartsWith("data:"))
                {
                    helper.SetWelcomeLogo(this.FileFromBase64String(images.welcomeLogo.url, localDataStore));
                }
                else if (images.welcomeLogo.url.Equals("images/WelcomeLogo.gif"))
                {
                    helper.ResetWelcomeLogo();
                }
                else if (currentHelper != null)
                {
                    helper.SetWelcomeLogo(currentHelper.GetWelcomeLogoLocalPath());
                }

                if (images.bannerBg.url.StartsWith("data:"))
                {
                    helper.SetBannerBg(this.FileFromBase64String(images.bannerBg.url, localDataStore));
                }
                else if (images.bannerBg.url.Equals("images/WelcomeSideBanner.gif"))
                {
                    helper.ResetBannerBg();
                }
                else if (currentHelper != null)
                {
                    helper.SetBannerBg(currentHelper.GetBannerBgLocalPath());
                }

                if (images.loginBg.url.StartsWith("data:"))
                {
                    helper.SetLoginBg(this.FileFromBase64String(images.loginBg.url, localDataStore));
                }
                else if (images.loginBg.url.Equals("images/WatermarkLogin.gif"))
                {
                    helper.ResetLoginBg();
                }
                else if (currentHelper != null)
                {
                    helper.SetLoginBg(currentHelper.GetLoginBgLocalPath());
                }

                if (images.leftPaneBg.url.StartsWith("data:"))
                {
                    helper.SetLeftPaneBg(this.FileFromBase64String(images.leftPaneBg.url, localDataStore));
                }
                else if (images.leftPaneBg.url.Equals("images/WatermarkSideNav.gif"))
                {
                    helper.ResetLeftPaneBg();
                }
                else if (currentHelper != null)
                {
                    helper.SetLeftPaneBg(currentHelper.GetLeftPaneBgLocalPath());
                }

                if (images.toolbarBg.url.StartsWith("data:") )
                {
                    helper.SetToolbarBg(this.FileFromBase64String(images.toolbarBg.url, localDataStore));
                }
                else if (images.toolbarBg.url.Equals("images/docTBbg.gif"))
                {
                    helper.ResetToolbarBg();
                }
                else if (currentHelper != null)
                {
                    helper.SetToolbarBg(currentHelper.GetToolbarBgLocalPath());
                }

                // Blank flags are always applied after the image branches, whatever kind of URL
                // came in.
                helper.SetMainLogoBlank(images.mainLogo.blank);
                helper.SetWelcomeLogoBlank(images.welcomeLogo.blank);
                helper.SetBannerBgBlank(images.bannerBg.blank);
                helper.SetLoginBgBlank(images.loginBg.blank);
                helper.SetLeftPaneBgBlank(images.leftPaneBg.blank);
                helper.SetToolbarBgBlank(images.toolbarBg.blank);

                // set all CSS from the mapped colors
                foreach (BasicColor c in colors.colors)
                {
                    this.SetColorSet(this.GetColorSetConstant(c.key), c.color, theme);
                    // subColors may arrive as null from a deserialized request, even though the
                    // field defaults to an empty array.
                    if (c.subColors != null)
                    {
                        foreach (BasicColor c2 in c.subColors)
                        {
                            this.SetColorSet(this.GetColorSetConstant(c2.key), c2.color, theme);
                        }
                    }
                }

                // generate and save the theme file
                ThemeWriter writer = new ThemeWriter(theme, helper.PathToCustomFiles);
                // The CSS is produced only after every color has been set on the theme, so the
                // order matters: colors set later would not be in the file.
                string cssContent = writer.ReplaceGeneratedCss();
                
                try
                {
                    helper.SetCustomCss(cssContent);
                }
                catch (UnauthorizedAccessException ex)
                {
                    // Outside cloud mode the denied-permission message is wrapped in a localized
                    // explanation. The exception is rethrown with the same type so the outer
                    // handler still sets the 500 status.
                    String message = ex.Message;
                    if (!WLConfigHelper.CloudMode)
                    {
                        message = string.Format(StringTable.GetString("SAVE_CUSTOMIZATION_PERMISSION_DENIED_FORMATTER"), message);
                    }

                    throw new UnauthorizedAccessException(message);
                }

                // Runs only if the CSS write succeeded. Any exception above skips it.
                helper.SaveVdirChanges(accountId);
            }
            catch (Exception e)
            {
                // The status code and description are set before rethrowing so the client sees the
                // message. `throw e` resets the stack trace of the original exception.
                HttpContext.Current.Response.StatusCode = 500;
                HttpContext.Current.Response.StatusDescription = e.Message;
                Logger.WriteLogEntry(e, WLLogLevel.Error);
                throw e;
            }

            return result;
        }

        /// <summary>
        /// Gets a simplified color set, which has a limited number of keys and maps each to a single 
        /// color. If multiple values in the mapping are different, the color is returned as null.
        /// If SubColors is not null, the corresponding key's color must match each subColor's key in order
        /// to return a non-null value.
        /// </summary>
        /// <param name="vdirName">vdirName of Weblink</param>
        /// <returns>The colors.</returns>
        [WLWebMethod]
        public BasicColors GetBasicColors(string vdirName)
        {
            // initialize the list of keys
            BasicColors colors = this.GetDefaultBasicColors();

            try
            {
                CustomizationHelper helper = new CustomizationHelper(this.GetAccountId(), WLConfigHelper.UseWebStorage, vdirName);
                string cssFile = helper.GetCustomCssLocalPath();

                // if there's an existing theme, overwrite the initialized color values with the theme values
                if (!String.IsNullOrEmpty(cssFile))
                {
                    WebLinkTheme theme = new WebLinkTheme(helper);
                    ThemeReader reader = new ThemeReader(theme, helper.PathToCustomFiles);
                    reader.Read(cssFile);

                    foreach (BasicColor parentColor in colors.colors)
                    {
                        // Passing null as inheritSet compares only the key's own enums. A null
                        // result, for an unknown or category key, keeps the default value.
                        BasicColor setColor = this.GetColorSet(this.GetColorSetConstant(parentColor.key), null, theme);
                        if (setColor != null)
                        {
                            parentColor.color = setColor.color;
                            parentColor.allMatch = setColor.allMatch;
                        }

                        if (parentColor.subColors != null && parentColor.subColors.Length > 0)
                        {
                            foreach (BasicColor subColor in parentColor.subColors)
                            {
                                // get the first color in the list and check whether it's the same for all
                                setColor = this.GetColorSet(this.GetColorSetConstant(subColor.key), null, theme);
                                if (setColor != null)
                                {
                                    subColor.color = setColor.color;
                                    subColor.allMatch = setColor.allMatch;
                                }

                                // allMatch goes false whenever a sub-color differs from a
                                // non-empty parent color. Category parents have no color of their
                                // own by default, so unless the theme supplies one, this check is
                                // skipped for them.
                                if (!String.IsNullOrEmpty(parentColor.color) && subColor.color != parentColor.color)
                                {
                                    parentColor.allMatch = false;
                                }
                            }
                        }                   
                    }
                }
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.Error);
            }

            return colors;
        }

        /// <summary>
        /// Gets a simplified color set, which has a limited number of keys and maps each to a single 
        /// color. This returns the same structure as GetBasicColors(), except it only retrieves the default
        /// settings for Weblink generally
        /// </summary>
        /// <returns>Default Webling color values</returns>
        [WLWebMethod]
        public BasicColors GetDefaultColors()
        {
           return this.GetDefaultBasicColors();
        }

        /// <summary>
        /// Determines if all items in the WebLinkColor[] list have the same color, and returns that value.
        /// </summary>
        /// <returns>The first color in the set, if all are the same. Null if unset or different.</returns>
        private BasicColor GetColorSet(WebLinkColor[] set, WebLinkColor[] inheritSet, WebLinkTheme theme)
        {
            if (set == null)
            {
                return null;
            }

            BasicColor returnColor = new BasicColor();
            WebLinkColor[] colorList = set;
            if (inheritSet != null)
            {
                // When inheritSet is given, both arrays are concatenated into a new array, so the
                // static sets are never modified.
                colorList = new WebLinkColor[set.Length + inheritSet.Length];
                set.CopyTo(colorList, 0);
                inheritSet.CopyTo(colorList, set.Length);
            }

            for (int i = 0; i < colorList.Length; i++)
            {
                string setColor = theme.GetColor(colorList[i]);
                if (String.IsNullOrEmpty(returnColor.color) && !string.IsNullOrEmpty(setColor))
                {
                    returnColor.color = setColor;
                }
                else if (!string.IsNullOrEmpty(setColor) && !setColor.Equals(returnColor.color))
                {
                    returnColor.allMatch = false;
                    break;
                }
            }

            return returnColor;
        }

        /// <summary>
        /// Sets all color properties in the given set to the value.
        /// </summary>
        private void SetColorSet(WebLinkColor[] set, string value, WebLinkTheme theme)
        {
            if (set == null)
            {
                return;
            }

            foreach (WebLinkColor c in set)
            {
                theme.SetColor(c, value);
            }
        }       

        /// <summary>
        /// Gets details about the effective images for the theme in the current customization directory. 
        /// Default URLs will be returned if no images are customized.
        /// </summary>
        /// <returns>ThemeImages with details about all images for the theme.</returns>
        [WLWebMethod]
        public ThemeImages GetThemeImages(string vdirName)
        {
            // Starting from the defaults means a failure part-way through still returns every
            // image, with the remaining ones at their defaults.
            ThemeImages images = this.GetDefaultImages();
            try
            {
                CustomizationHelper helper = new CustomizationHelper(this.GetAccountId(), WLConfigHelper.UseWebStorage, vdirName);
                // Outside cloud mode, a tick value is appended to each URL so browsers refetch
                // images that were just saved. In cloud mode the URLs are left as they are.
                string tic = WLConfigHelper.CloudMode? "":"?t=" + DateTime.Now.Ticks.ToString();
                images.mainLogo = new ThemeImage
                {
                    url = helper.GetImageSrc("images/LfWLLogo.gif", "images/LfWLLogo.gif") + tic,
                    blank = helper.GetMainLogoBlank()
                };
                images.welcomeLogo = new ThemeImage
                {
                    url = helper.GetImageSrc("images/WelcomeLogo.gif", "images/WelcomeLogo.gif") + tic,
                    blank = helper.GetWelcomeLogoBlank()
                };
                images.bannerBg = new ThemeImage
                {
                    url = helper.GetImageSrc("images/WelcomeSideBanner.gif", "images/WelcomeSideBanner.gif") + tic,
                    blank = helper.GetBannerBgBlank()
                };
                images.loginBg = new ThemeImage
                {
                    url = helper.GetImageSrc("images/WatermarkLogin.gif", "images/WatermarkLogin.gif") + tic,
                    blank = helper.GetLoginBgBlank()
                };
                images.leftPaneBg = new ThemeImage
                {
                    url = helper.GetImageSrc("images/WatermarkSideNav.gif", "images/WatermarkSideNav.gif") + tic,
                    blank = helper.GetLeftPaneBgBlank()
                };
                images.toolbarBg = new ThemeImage
                {
                    url = helper.GetImageSrc("images/docTBbg.gif", "images/docTBbg.gif") + tic,
                    blank = helper.GetToolbarBgBlank()
                };
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.Error);
            }

            return images;
        }

        /// <summary>
        /// Gets details about the default images for the theme. Default URLs will be returned.
        /// </summary>
        /// <returns>ThemeImages with details about all default images for the theme.</returns>
        [WLWebMethod]
        public ThemeImages GetDefaultImages()
        {
            ThemeImages images = new ThemeImages();
            try
            {
                images.mainLogo = new ThemeImage
                {
                    url = "images/LfWLLogo.gif",
                    blank = false
                };
                images.welcomeLogo = new ThemeImage
                {
                    url = "images/WelcomeLogo.gif",
                    blank = false
                };
                // Backgrounds default to blank and logos do not. SaveTheme stores these flags as
                // they come in.
                images.bannerBg = new ThemeImage
                {
                    url = "images/WelcomeSideBanner.gif",
                    blank = true
                };
                images.loginBg = new ThemeImage
                {
                    url = "images/WatermarkLogin.gif",
                    blank = true
                };
                images.leftPaneBg = new ThemeImage
                {
                    url = "images/WatermarkSideNav.gif",
                    blank = true
                };
                images.toolbarBg = new ThemeImage
                {
                    url = "images/docTBbg.gif",
                    blank = true
                };
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.Error);
            }

            return images;
        }

        /// <summary>
        /// Returns "common" sets of default colors used in the basic mode UI.
        /// </summary>
        private BasicColors GetDefaultBasicColors()
        {
            BasicColors colors = new BasicColors();
            List<BasicColor> colorList = new List<BasicColor>();

            BasicColor general = new BasicColor() { key = "BACKGROUND_SET", color = "#FAFAFA", isCategory = false };
            colorList.Add(general);
            general = new BasicColor() { key = "ALT_BACKGROUND_SET", color = "#FFFFFF", isCategory = false};
            colorList.Add(general);
            BasicColor[] subList = new BasicColor[] { 
                new BasicColor() {key ="GRID_BACKGROUND", color= "#FFFFFF", isCategory = false},
                new BasicColor() { key = "ALTERNATE_GRID_ROWS", color = "#FFFFFF", isCategory = false } 
            };
            general = new BasicColor()
            {
                key = "GRID_BACKGROUND_GENERAL",
                isCategory = true,
                subColors = subList
            };
            colorList.Add(general);

            subList = new BasicColor[] {
                new BasicColor() { key = "TEXT_SET", color = "#202020", isCategory = false },
                new BasicColor() { key = "EMPHASIZED_SET", color = "#202020", isCategory = false }
            };
            general = new BasicColor()
            {
                key = "TEXT_SET_GENERAL",
                isCategory = true,
                subColors = subList
            };
            colorList.Add(general);
            general = new BasicColor() { key = "LINK_SET", color = "#0069BA", isCategory = false};
            colorList.Add(general);

            subList = new BasicColor[] {
                new BasicColor(){ key = "TOP_BAR_BACKGROUND", color="#157AC7", isCategory = false},
                new BasicColor() { key = "TOP_BAR_LINK", color = "#FFFFFF", isCategory = false }
            };
            general = new BasicColor()
            {
                key = "TOP_BAR",
                isCategory = true,
                subColors = subList
            };
            colorList.Add(general);

            general = new BasicColor(){key = "BORDER_SET", color = "#DDDDDD", isCategory = false};
            colorList.Add(general);

            subList = new BasicColor[] {
                new BasicColor() { key = "HEADER_FOOTER_SET", color = "#FAFAFA", isCategory = false },
                new BasicColor() { key = "GRID_HEADER_SET", color = "#F3F3F3", isCategory = false }
            };
            general = new BasicColor()
            {
                key = "HEADER_FOOTER_SET_GENERAL",
                isCategory = true,
                subColors = subList
            };
            colorList.Add(general);

            general = new BasicColor() { key = "SELECTION_HIGHLIGHTS", color = "#E2F3F7", isCategory = false};
            colorList.Add(general);
            general = new BasicColor() { key = "SELECTION_EMPHASIS", color = "#0DA88B", isCategory = false};
            colorList.Add(general);

            colors.colors = colorList.ToArray();
            return colors;
        }

        /// <summary>
        /// Gets the array of enum values to map to a specific key that the API supports.
        /// </summary>
        private WebLinkColor[] GetColorSetConstant(String key)
        {
            switch (key)
            {
                case "BACKGROUND_SET":
                    return ThemeService.BACKGROUND_SET;
                case "ALT_BACKGROUND_SET":
                    return ThemeService.ALT_BACKGROUND_SET;
                case "GRID_BACKGROUND":
                    return ThemeService.GRID_BACKGROUND;
                case "ALTERNATE_GRID_ROWS":
                    return ThemeService.ALTERNATE_GRID_ROWS;
                case "TEXT_SET":
                    return ThemeService.TEXT_SET;
                case "EMPHASIZED_SET":
                    return ThemeService.EMPHASIZED_SET;
                case "LINK_SET":
                    return ThemeService.LINK_SET;
                case "TOP_BAR_BACKGROUND":
                    return ThemeService.TOP_BAR_BACKGROUND;
                case "TOP_BAR_LINK":
                    return ThemeService.TOP_BAR_LINK;
                case "BORDER_SET":
                    return ThemeService.BORDER_SET;
                case "HEADER_FOOTER_SET":
                    return ThemeService.HEADER_FOOTER_SET;
                case "GRID_HEADER_SET":
                    return ThemeService.GRID_HEADER_SET;
                case "SELECTION_HIGHLIGHTS":
                    return ThemeService.SELECTION_HIGHLIGHTS;
                case "SELECTION_EMPHASIS":
                    return ThemeService.SELECTION_EMPHASIS;
                default:
                    return null;
            }
        }

        /// <summary>
        /// Each array lists every theme property that one basic key controls. An enum listed in two
        /// sets would be written by both, and the one applied later would win.
        /// </summary>
        protected static WebLinkColor[] BACKGROUND_SET = {
            WebLinkColor.GENERAL_BACKGROUND,
            WebLinkColor.WELCOME_BACKGROUND,
            WebLinkColor.SIDE_PANE_BACKGROUND,
            WebLinkColor.DIALOG_INNER_BACKGROUND
        };

        protected static WebLinkColor[] ALT_BACKGROUND_SET = {
            WebLinkColor.LOGIN_BACKGROUND,
            WebLinkColor.PREFERENCES_PANEL_BACKGROUND,
            WebLinkColor.SEARCH_RESULTS_BACKGROUND,
            WebLinkColor.OTHER_LT_BACKGROUND
        };

        protected static WebLinkColor[] GRID_BACKGROUND = { WebLinkColor.GRID_BACKGROUND };
        protected static WebLinkColor[] ALTERNATE_GRID_ROWS = { WebLinkColor.ALTERNATE_ROW };

        protected static WebLinkColor[] TEXT_SET = {
            WebLinkColor.GENERAL_TEXT,
            WebLinkColor.TEXTVIEW_TEXT,
            WebLinkColor.TOOLBAR_TEXT,
            WebLinkColor.GRID_TEXT,
            WebLinkColor.COLUMN_HEADER_COLOR,
            WebLinkColor.DIALOG_INNER_TEXT,
            WebLinkColor.SEARCH_RESULTS_TEXT,
            WebLinkColor.NAVIGATION_LINK
        };

        protected static WebLinkColor[] EMPHASIZED_SET = {
            WebLinkColor.EMPHASIZED_SET,
            WebLinkColor.METADATA_PANE_EMPHASIZED,
            WebLinkColor.DIALOG_OUTER_TEXT
        };

        protected static WebLinkColor[] LINK_SET = { WebLinkColor.GENERAL_LINK };

        protected static WebLinkColor[] TOP_BAR_BACKGROUND = { WebLinkColor.TOP_BAR };
        protected static WebLinkColor[] TOP_BAR_LINK = { WebLinkColor.TOP_BAR_LINK };

        protected static WebLinkColor[] BORDER_SET = {
            WebLinkColor.SECTION_BORDER,
            WebLinkColor.SIDE_PANEL_BORDER,
            WebLinkColor.DIALOG_BORDER,
            WebLinkColor.LOGIN_BORDER,
            WebLinkColor.GRID_BORDER,
            WebLinkColor.NAVIGATION_LOWER_BORDER,
            WebLinkColor.TOOLBAR_BORDER,
            WebLinkColor.OTHER_BORDER
        };

        protected static WebLinkColor[] HEADER_FOOTER_SET = {
            WebLinkColor.DIALOG_OUTER_BACKGROUND,
            WebLinkColor.SEARCH_SELECTOR,
            WebLinkColor.SEARCH_PANE_HEADER_FOOTER,
            WebLinkColor.TOOLBAR_BACKGROUND,
            WebLinkColor.SEARCH_RESULTS_PAGER_BACKGROUND
        };

        protected static WebLinkColor[] GRID_HEADER_SET = { 
            WebLinkColor.COLUMN_HEADER_BACKGROUND,
            WebLinkColor.BROWSER_FOOTER
        };

        protected static WebLinkColor[] SELECTION_HIGHLIGHTS = { 
            WebLinkColor.GRID_SELECTION_HIGHLIGHT,
            WebLinkColor.THUMB_SELECTION_HIGHLIGHT,
            WebLinkColor.OTHER_HIGHLIGHT
        };

        protected static WebLinkColor[] SELECTION_EMPHASIS = { WebLinkColor.SELECTION_EMPHASIS };

        /// <summary>
        /// Creates a new file based on given base64 encoded image data.
        /// </summary>
        /// <param name="imgData">The base64 encoded image data.</param>
        /// <param name="dataStore">The data store used to generate a path for the new file.</param>
        /// <returns>The path of the new file.</returns>
        private string FileFromBase64String(string imgData, LocalDataStore dataStore)
        {
            // The file name comes from a fresh Guid, so repeated uploads of the same image never
            // overwrite each other. The caller hands the returned path to the helper's Set*
            // methods.
            string tempPath = dataStore.GetLocalPath(Guid.NewGuid());
            // Takes everything after the first "base64," marker, 7 being that marker's length. If
            // the marker is absent, IndexOf gives -1 and the substring starts at index 6, so
            // FromBase64String receives the prefix text and will usually throw FormatException,
            // which SaveTheme reports as a 500.
            byte[] contents = System.Convert.FromBase64String(imgData.Substring(imgData.IndexOf("base64,") + 7)); // substring is for filtering out the base64 data type prefix
            File.WriteAllBytes(tempPath, contents);
            return tempPath;
        }
    }

    /// <summary>
    /// Simplified collection of a color key (keys are a not actual enums in CloudStore so attribute keys match) and 
    /// representative color string.
    /// </summary>
    [Serializable]
    public class BasicColors
    {
        /// <summary>
        /// List of basic options for color settings.
        /// </summary>
        public BasicColor[] colors;
    }

    /// <summary>
    /// Simplified collection of a color key (keys are a not actual enums in CloudStore so attribute keys match) and 
    /// representative color string.
    /// </summary>
    [Serializable]
    public class BasicColor
    {
        /// <summary>
        /// The key of the color option.
        /// </summary>
        public string key;

        /// <summary>
        /// True if this value does not itself support saving, but some color property selecting this is set to represent all of them. (e.g. *_GENERAL).
        /// </summary>
        public bool isCategory;

        /// <summary>
        /// The color string to represent the color. May be rgb/hsl syntax or a literal color name in the CSS values.
        /// </summary>
        public String color;

        /// <summary>
        /// If key specifies a category that can support multiple concrete keys, this is the list of keys whose color must always be the same as the value of the parent key
        /// to return the parent's color value without null.
        /// </summary>
        public BasicColor[] subColors = new BasicColor[0];

        /// <summary>
        /// Set to true if this color came from theme custom CSS and all properties represented by this BasicColor currently match. 
        /// Set to false in this case if the non-main colors in the set don't all match. 
        /// </summary>
        public bool allMatch = true;
    }

    /// <summary>
    /// Collection of theme images that can be modified.
    /// </summary>
    [Serializable]
    public class ThemeImages
    {
        public ThemeImage mainLogo;
        public ThemeImage welcomeLogo;
        public ThemeImage bannerBg;
        public ThemeImage loginBg;
        public ThemeImage leftPaneBg;
        public ThemeImage toolbarBg;
    }

    /// <summary>
    /// Content for an image in the theme.
    /// </summary>
    [Serializable]
    public class ThemeImage
    {
        public String url;
        public bool blank;
        /// <summary>
        /// Width and height are never set by this service, so they always serialize as 0.
        /// </summary>
        public int width;
        public int height;
    }
}
