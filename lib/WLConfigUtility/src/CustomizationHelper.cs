/*
 * Maps a virtual directory's look and feel to files on disk and to the URLs that serve them.
 * RelativeFolder builds one relative path from the account, the directory and an optional preview
 * key. PathToCustomFiles and LocalPath turn that path into disk paths, and CustomFilesUrl turns it
 * into URLs under BaseUrl. In preview mode the read methods look for the preview's own file first,
 * then fall back to a fresh helper with no preview key, which stops there. The Blank flags live in
 * a per-instance XDocument that stays in memory until SaveVdirChanges writes it. Titles and
 * welcome texts come from the directory's configuration through WLConfigHelper.
 */
using System;
using System.IO;
using System.Web;
using System.Xml.Linq;

namespace WLConfigUtility
{
    /// <summary>
    /// The custom files of a virtual directory (logos and images, custom CSS, search-results
    /// configuration and XSLT, search forms) kept under the install folder:
    /// CustomFiles/[Accounts/&lt;account&gt;/]&lt;vdir&gt;/[Preview/&lt;key&gt;/]. Their URLs are
    /// BaseUrl + "CustomFiles/..." (the site serves that folder under its application path).
    /// </summary>
    public class CustomizationHelper
    {
        public const string CUSTOM_FILES_FOLDER = "CustomFiles";
        public const string CUSTOM_CSS_FILE = "CustomWebLinkStyles.css";
        public const string SEARCH_RESULTS_CONFIG_FILE = "SearchResultsConfig.xml";
        public const string SEARCH_RESULTS_FILE = "SearchResults.xsl";
        public const string SEARCH_PREVIEW_FILE = "SearchResultsPreview.html";
        public const string SEARCH_FORMS_FOLDER = "SearchForms";
        /// <summary>
        /// Holds only the Blank flags, stored as boolean attributes on its root element.
        /// </summary>
        private const string SETTINGS_FILE = "Customization.xml";

        /// <summary>
        /// Each image path is both a URL suffix and, with "/" swapped for the platform separator, a
        /// path under the custom folder. It also serves as the default src, so when no custom image
        /// exists the page gets this relative path unchanged.
        /// </summary>
        private const string MAIN_LOGO = "images/LfWLLogo.gif";
        private const string WELCOME_LOGO = "images/WelcomeLogo.gif";
        private const string BANNER_BG = "images/WelcomeSideBanner.gif";
        private const string LOGIN_BG = "images/WatermarkLogin.gif";
        private const string LEFT_PANE_BG = "images/WatermarkSideNav.gif";
        private const string TOOLBAR_BG = "images/docTBbg.gif";

        private readonly string m_accountId;
        private readonly bool m_useWebStorage;
        private string m_vdirName;
        private string m_previewKey;
        /// <summary>
        /// Loaded lazily by Settings and cached for the life of the instance. Flag changes reach
        /// the disk only through SaveVdirChanges.
        /// </summary>
        private XDocument m_settings;

        public CustomizationHelper(string accountId, bool useWebStorage, string vdirName)
            : this(accountId, null, useWebStorage, vdirName)
        {
        }

        public CustomizationHelper(string accountId, string previewKey, bool useWebStorage, string vdirName)
        {
            // A null account becomes "", which RelativeFolder treats as having no account folder.
            // An empty vdir name means the current directory.
            m_accountId = accountId ?? string.Empty;
            m_previewKey = previewKey;
            m_useWebStorage = useWebStorage;
            m_vdirName = string.IsNullOrEmpty(vdirName) ? WLConfigHelper.GetVirtualDirectoryName() : vdirName;
        }

        /// <summary>The preview copy in use (null or empty: the live files).</summary>
        public string PreviewKey
        {
            get { return m_previewKey; }
            set { m_previewKey = value; }
        }

        /// <summary>The folder of this directory's custom files.</summary>
        public string PathToCustomFiles
        {
            get
            {
                // The folder is created on every read, so any LocalPath call, including a read
                // such as GetImageSrc, leaves the directory (and a preview's folder) on disk.
                string path = Path.Combine(Path.Combine(InstallDir.Path, CUSTOM_FILES_FOLDER), RelativeFolder.Replace('/', Path.DirectorySeparatorChar));
                Directory.CreateDirectory(path);
                return path;
            }
        }

        /// <summary>The application path of the site, ending in "/".</summary>
        public string BaseUrl
        {
            get
            {
                // Used when there is no HTTP context or the request is unavailable. For example,
                // vdir "Docs" gives "/Docs/". A root ApplicationPath of "/" stays "/".
                string appPath = "/" + m_vdirName;
                try
                {
                    if (HttpContext.Current != null)
                    {
                        appPath = HttpContext.Current.Request.ApplicationPath;
                    }
                }
                catch (HttpException)
                {
                }
                return appPath.EndsWith("/") ? appPath : appPath + "/";
            }
        }

        public string JQueryUrl
        {
            get { return BaseUrl + "js/jquery.min.js"; }
        }

        private string RelativeFolder
        {
            get
            {
                // the names come from requests: each becomes one folder name
                string folder = m_useWebStorage && !string.IsNullOrEmpty(m_accountId)
                    ? "Accounts/" + SafeName(m_accountId) + "/" + SafeName(m_vdirName)
                    : SafeName(m_vdirName);
                if (!string.IsNullOrEmpty(m_previewKey))
                {
                    folder += "/Preview/" + SafeName(m_previewKey);
                }
                return folder;
            }
        }

        private string CustomFilesUrl
        {
            // For example, an application path "/Docs/" and vdir "Docs" give
            // "/Docs/CustomFiles/Docs/".
            get { return BaseUrl + CUSTOM_FILES_FOLDER + "/" + RelativeFolder + "/"; }
        }

        /// <summary>Reads the directory's settings afresh (the name "" stands for the current directory).</summary>
        public void LoadVDir(string vdirName, bool refresh, string accountId)
        {
            // Only the directory name changes here. The accountId argument only chooses which
            // configuration to refresh; paths keep using the account given to the constructor.
            m_vdirName = string.IsNullOrEmpty(vdirName) ? WLConfigHelper.GetVirtualDirectoryName() : vdirName;
            if (refresh)
            {
                WLConfigHelper.GetConfiguration(accountId).Refresh();
            }
        }

        /// <summary>Writes the settings changed through this helper (the Set*Blank flags) to its folder.</summary>
        public void SaveVdirChanges(string accountId)
        {
            // Nothing is written unless a flag was read or set through this instance. Once loaded,
            // the whole document is saved to the current folder, which is the preview's folder
            // when a preview key is set.
            if (m_settings != null)
            {
                m_settings.Save(LocalPath(SETTINGS_FILE));
            }
        }

        #region Images

        /// <summary>
        /// The URL of the custom image: the preview's own if it has one, else the live one, else
        /// defaultSrc.
        /// </summary>
        public string GetImageSrc(string relativePath, string defaultSrc)
        {
            // The check is made in the current folder first. A preview without its own copy asks a
            // live helper, which has no preview key, so the fallback goes at most one level deep
            // before defaultSrc.
            if (File.Exists(LocalPath(relativePath)))
            {
                return CustomFilesUrl + relativePath;
            }
            if (!string.IsNullOrEmpty(m_previewKey))
            {
                return LiveHelper().GetImageSrc(relativePath, defaultSrc);
            }
            return defaultSrc;
        }

        public string GetMainLogoSrc() { return GetImageSrc(MAIN_LOGO, MAIN_LOGO); }
        public string GetMainLogoLocalPath() { return LocalPath(MAIN_LOGO); }
        public void SetMainLogo(string sourceFile) { SetImage(MAIN_LOGO, sourceFile); }
        /// <summary>
        /// Deleting removes only the copy in the current folder, so resetting an image in a preview
        /// brings the live image back through the GetImageSrc fallback.
        /// </summary>
        public void ResetMainLogo() { DeleteFile(MAIN_LOGO); }
        public bool GetMainLogoBlank() { return GetFlag("MainLogoBlank"); }
        public void SetMainLogoBlank(bool blank) { SetFlag("MainLogoBlank", blank); }

        public string GetWelcomeLogoSrc() { return GetImageSrc(WELCOME_LOGO, WELCOME_LOGO); }
        public string GetWelcomeLogoLocalPath() { return LocalPath(WELCOME_LOGO); }
        public void SetWelcomeLogo(string sourceFile) { SetImage(WELCOME_LOGO, sourceFile); }
        public void ResetWelcomeLogo() { DeleteFile(WELCOME_LOGO); }
        public bool GetWelcomeLogoBlank() { return GetFlag("WelcomeLogoBlank"); }
        public void SetWelcomeLogoBlank(bool blank) { SetFlag("WelcomeLogoBlank", blank); }

        public string GetBannerBgSrc() { return GetImageSrc(BANNER_BG, BANNER_BG); }
        public string GetBannerBgLocalPath() { return LocalPath(BANNER_BG); }
        public void SetBannerBg(string sourceFile) { SetImage(BANNER_BG, sourceFile); }
        public void ResetBannerBg() { DeleteFile(BANNER_BG); }
        public bool GetBannerBgBlank() { return GetFlag("BannerBgBlank"); }
        public void SetBannerBgBlank(bool blank) { SetFlag("BannerBgBlank", blank); }

        public string GetLoginBgSrc() { return GetImageSrc(LOGIN_BG, LOGIN_BG); }
        public string GetLoginBgLocalPath() { return LocalPath(LOGIN_BG); }
        public void SetLoginBg(string sourceFile) { SetImage(LOGIN_BG, sourceFile); }
        public void ResetLoginBg() { DeleteFile(LOGIN_BG); }
        public bool GetLoginBgBlank() { return GetFlag("LoginBgBlank"); }
        public void SetLoginBgBlank(bool blank) { SetFlag("LoginBgBlank", blank); }

        public string GetLeftPaneBgSrc() { return GetImageSrc(LEFT_PANE_BG, LEFT_PANE_BG); }
        public string GetLeftPaneBgLocalPath() { return LocalPath(LEFT_PANE_BG); }
        public void SetLeftPaneBg(string sourceFile) { SetImage(LEFT_PANE_BG, sourceFile); }
        public void ResetLeftPaneBg() { DeleteFile(LEFT_PANE_BG); }
        public bool GetLeftPaneBgBlank() { return GetFlag("LeftPaneBgBlank"); }
        public void SetLeftPaneBgBlank(bool blank) { SetFlag("LeftPaneBgBlank", blank); }

        public string GetToolbarBgSrc() { return GetImageSrc(TOOLBAR_BG, TOOLBAR_BG); }
        public string GetToolbarBgLocalPath() { return LocalPath(TOOLBAR_BG); }
        public void SetToolbarBg(string sourceFile) { SetImage(TOOLBAR_BG, sourceFile); }
        public void ResetToolbarBg() { DeleteFile(TOOLBAR_BG); }
        public bool GetToolbarBgBlank() { return GetFlag("ToolbarBgBlank"); }
        public void SetToolbarBgBlank(bool blank) { SetFlag("ToolbarBgBlank", blank); }

        #endregion

        #region Welcome page texts (the directory's settings)

        public string GetCustomTitle(string defaultTitle)
        {
            WLVirtualDirectory vdir = GetVirtualDirectory();
            return vdir == null || string.IsNullOrEmpty(vdir.CustomTitle) ? defaultTitle : vdir.CustomTitle;
        }

        public string GetCustomWelcomeText(string defaultText)
        {
            WLVirtualDirectory vdir = GetVirtualDirectory();
            return vdir == null || string.IsNullOrEmpty(vdir.CustomWelcomeText) ? defaultText : vdir.CustomWelcomeText;
        }

        public bool GetHideWelcomeSearch()
        {
            WLVirtualDirectory vdir = GetVirtualDirectory();
            return vdir != null && vdir.HideWelcomeSearch;
        }

        #endregion

        #region Styles

        public string GetCustomCssLocalPath() { return LocalPath(CUSTOM_CSS_FILE); }

        public void SetCustomCss(string css)
        {
            // A null css still creates an empty file. That file exists, so GetWebLinkStylesCssSrc
            // then returns its URL instead of falling back to the live sheet.
            File.WriteAllText(GetCustomCssLocalPath(), css ?? string.Empty);
        }

        /// <summary>The URL of the custom style sheet (the preview's, else the live one), or "" when there is none.</summary>
        public string GetWebLinkStylesCssSrc()
        {
            if (File.Exists(GetCustomCssLocalPath()))
            {
                return CustomFilesUrl + CUSTOM_CSS_FILE;
            }
            // Outside preview mode, a missing sheet gives "", which callers can treat as having no
            // custom sheet.
            return string.IsNullOrEmpty(m_previewKey) ? string.Empty : LiveHelper().GetWebLinkStylesCssSrc();
        }

        /// <summary>The font rules of the custom style sheet (rules naming font-family), for standalone pages.</summary>
        public string GetFontStyleCss()
        {
            string path = GetCustomCssLocalPath();
            // Unlike GetWebLinkStylesCssSrc, this reads only the current folder, with no fallback
            // from a preview to the live sheet.
            if (!File.Exists(path))
            {
                return string.Empty;
            }
            System.Text.StringBuilder fonts = new System.Text.StringBuilder();
            // Splitting on '}' makes each piece one rule body without its closing brace, and the
            // brace is added back. For example, "h1{font-family:Arial}p{color:red}" yields
            // "h1{font-family:Arial\n}\n".
            foreach (string rule in File.ReadAllText(path).Split('}'))
            {
                if (rule.IndexOf("font-family", StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    fonts.Append(rule.Trim()).Append("\n}\n");
                }
            }
            return fonts.ToString();
        }

        #endregion

        #region Search results

        public string GetSearchResultsConfigFileLocalPath() { return LocalPath(SEARCH_RESULTS_CONFIG_FILE); }
        public void SetSearchResultsConfigFile(string contents) { File.WriteAllText(GetSearchResultsConfigFileLocalPath(), contents ?? string.Empty); }
        /// <summary>The saved search-results XSLT, or empty when none was saved (the site's own one serves).</summary>
        public string GetSearchResultsFileLocalPath() { return File.Exists(LocalPath(SEARCH_RESULTS_FILE)) ? LocalPath(SEARCH_RESULTS_FILE) : string.Empty; }
        public void SetSearchResultsFile(string contents) { File.WriteAllText(LocalPath(SEARCH_RESULTS_FILE), contents ?? string.Empty); }
        public void SetSearchPreview(string contents) { File.WriteAllText(LocalPath(SEARCH_PREVIEW_FILE), contents ?? string.Empty); }
        /// <summary>
        /// The URL is returned whether or not SetSearchPreview has written the file.
        /// </summary>
        public string GetSearchResultsPreviewSrc() { return CustomFilesUrl + SEARCH_PREVIEW_FILE; }

        #endregion

        #region Search forms

        /// <summary>The folder of a repository's search forms.</summary>
        public string GetSearchFormsFolder(string repoName)
        {
            // The repository name is sanitized into a single folder name under the current custom
            // folder, e.g. ".../SearchForms/Repo1". The folder is created on every call.
            string path = Path.Combine(Path.Combine(PathToCustomFiles, SEARCH_FORMS_FOLDER), SafeName(repoName));
            Directory.CreateDirectory(path);
            return path;
        }

        public string GetSearchFormsDesignerFile(string repoName, string searchFormId)
        {
            // The designer file and the compiled file share the sanitized id and differ only in
            // suffix: "id.designer.xml" versus "id.xml".
            return Path.Combine(GetSearchFormsFolder(repoName), SafeName(searchFormId) + ".designer.xml");
        }

        public string GetSearchFormsCompiledFile(string repoName, string searchFormId)
        {
            return Path.Combine(GetSearchFormsFolder(repoName), SafeName(searchFormId) + ".xml");
        }

        /// <summary>Stores a designer file as the designer file of a search form.</summary>
        public void SetSearchFormsDesignerFile(string sourceFile, string repoName, string searchFormId)
        {
            string target = GetSearchFormsDesignerFile(repoName, searchFormId);
            // Copying a file onto itself would make File.Copy throw, so storing the file that is
            // already in place is skipped. Any other existing target is overwritten.
            if (!string.Equals(Path.GetFullPath(sourceFile), Path.GetFullPath(target), StringComparison.Ordinal))
            {
                File.Copy(sourceFile, target, true);
            }
        }

        #endregion

        #region Helpers

        private WLVirtualDirectory GetVirtualDirectory()
        {
            WLVirtualDirectory vdir;
            // The callers treat a null result as "no directory" and use their defaults.
            WLConfigHelper.GetConfiguration(m_accountId).TryGetWLVirtualDirectory(m_vdirName, out vdir);
            return vdir;
        }

        private string LocalPath(string relativePath)
        {
            return Path.Combine(PathToCustomFiles, relativePath.Replace('/', Path.DirectorySeparatorChar));
        }

        private void SetImage(string relativePath, string sourceFile)
        {
            string target = LocalPath(relativePath);
            // A missing or empty source is ignored without an error, and any existing custom image
            // stays in place.
            if (string.IsNullOrEmpty(sourceFile) || !File.Exists(sourceFile))
            {
                return;
            }
            // PathToCustomFiles creates only the top folder, so the "images" subfolder has to be
            // created here before the copy.
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            if (!string.Equals(Path.GetFullPath(sourceFile), Path.GetFullPath(target), StringComparison.Ordinal))
            {
                File.Copy(sourceFile, target, true);
            }
        }

        private void DeleteFile(string relativePath)
        {
            string path = LocalPath(relativePath);
            if (File.Exists(path))
            {
                File.Delete(path);
            }
        }

        private XDocument Settings
        {
            get
            {
                if (m_settings == null)
                {
                    string file = LocalPath(SETTINGS_FILE);
                    // The flags come only from the current folder's file. A preview without its
                    // own Customization.xml starts with an empty root and does not inherit the
                    // live flags.
                    m_settings = File.Exists(file) ? XDocument.Load(file) : new XDocument(new XElement("Customization"));
                }
                return m_settings;
            }
        }

        private bool GetFlag(string name)
        {
            // A missing attribute gives null, which is read with the default false.
            return WLConfigHelper.GetBooleanValue((string)Settings.Root.Attribute(name), false);
        }

        private void SetFlag(string name, bool value)
        {
            Settings.Root.SetAttributeValue(name, value);
        }

        private CustomizationHelper LiveHelper()
        {
            // The same account, web storage mode and directory, but with no preview key, so this
            // helper reads the live files.
            return new CustomizationHelper(m_accountId, null, m_useWebStorage, m_vdirName);
        }

        private static string SafeName(string name)
        {
            // The characters that are invalid in file names depend on the platform, so '/' and '\'
            // are replaced explicitly to keep each name one folder level. For example, "a/b" gives
            // "a_b", ".." gives "_", and null gives "".
            string safe = name ?? string.Empty;
            foreach (char c in Path.GetInvalidFileNameChars())
            {
                safe = safe.Replace(c, '_');
            }
            safe = safe.Replace('/', '_').Replace('\\', '_');
            return safe == "." || safe == ".." ? "_" : safe;
        }

        #endregion
    }
}
