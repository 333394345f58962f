/*
 * Stores, restores and edits quick-search and fuzzy-search preferences for each repository, in a
 * web control. The preferences live in one browser cookie with a subkey per repository, named by
 * server and repository name. On the first request the static GetQuickSearchOptions reads that
 * subkey. If the cookie is absent or enables no search type, it falls back to the types configured
 * for the connection's virtual directory. Each change to a checkbox, radio button or text box
 * posts back at once. On every PreRender the current choices are written back to the cookie, and
 * then visibility and enabled state are applied from AllowQuickSearchChanges and
 * AllowFuzzyChanges.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

namespace WebLinkControls
{
    /// <summary>
    /// A sealed ScrollingControl whose child controls are placed in the inherited DisplayDiv. The
    /// same static key names and value format are used both to read and to write the cookie.
    /// </summary>
    [ToolboxData("<{0}:QuickSearchOptions runat=server></{0}:QuickSearchOptions>"),
     Designer(typeof(QuickSearchOptionsDesigner))]
    public sealed class QuickSearchOptions : ScrollingControl
    {
        /// <summary>
        /// Used for the cookie subkey, which dereferences Connection.Session.Repository, and for
        /// reading configured defaults. It must be set before PreRender whenever either Allow flag
        /// is true.
        /// </summary>
        public WLConnection Connection;

        /// <summary>
        /// Mode tokens in the fuzzy value, which is written as "1_Letters_2" or "1_Percentage_25".
        /// On read they are compared case-insensitively.
        /// </summary>
        public static readonly string PERCENTAGE_STRING = "Percentage";
        public static readonly string LETTERS_STRING = "Letters";

        /// <summary>
        /// Keys of the space-separated "key:value" pairs in each cookie subkey, for example "text:1
        /// entry:0 field:0 annotations:0 fuzzy:0". A search type is on only when its value is
        /// exactly "1".
        /// </summary>
        public static readonly string TEXT_STRING_KEY = "text";
        public static readonly string ENTRY_NAME_STRING_KEY = "entry";
        public static readonly string FIELD_STRING_KEY = "field";
        public static readonly string ANNOTATIONS_STRING_KEY = "annotations";
        public static readonly string FUZZY_STRING_KEY = "fuzzy";
        /// <summary>
        /// Name of the single cookie that holds the options for every repository, also returned by
        /// CookieName.
        /// </summary>
        public static readonly string COOKIE_NAME = "QuickSearchOptions";

        private bool m_AutoSave;
        private Internationalizer m_strings;
        private LiteralControl m_SectionHeader;
        private LiteralControl m_quickSearchLabel;
        private LiteralControl m_fuzzyOptionsLabel;

        /// <summary>
        /// The four search-type checkboxes. Their Checked values become the text, entry, field and
        /// annotations flags in the cookie.
        /// </summary>
        private CheckBox m_enableTextSearch;
        private CheckBox m_enableNameSearch;
        private CheckBox m_enableFieldSearch;
        private CheckBox m_enableAnnSearch;
        
        /// <summary>
        /// The fuzzy controls. The radio buttons share the group "fuzzyType", so only one mode can
        /// be selected, and each text box holds the number for its own mode.
        /// </summary>
        private CheckBox m_enableFuzzySearch;
        private RadioButton m_fuzzyPercentage;
        private RadioButton m_fuzzyLetters;
        private TextBox m_fuzzyPercentageTextBox;
        private TextBox m_fuzzyLettersTextBox;

        /// <summary>
        /// Fallbacks used when a fuzzy text box is empty or out of range: 25 for percentage mode
        /// and 1 for letters mode.
        /// </summary>
        private readonly int m_defaultFuzzyPercentage = 25;
        private readonly int m_defaultFuzzyLetters = 1;

        /// <summary>
        /// Constructor
        /// </summary>
        public QuickSearchOptions()
        {
            // Both Allow flags start false, so unless the page sets them, every option is hidden
            // and the cookie is expired at PreRender.
            m_strings = new Internationalizer();
            m_AutoSave = true;
            AllowQuickSearchChanges = false;
            AllowFuzzyChanges = false;
        }
        
        /// <summary>
        /// This property specifies whether the whether the Quick Search options can be changed. If this property is false the Quick Search options will not show in the controlled. False by default.
        /// </summary>
        public bool AllowQuickSearchChanges { get; set; }

        /// <summary>
        /// This property specifies whether the whether the fuzzy options can be changed. If this property is false the fuzzy options will not show in the controlled. False by default.
        /// </summary>
        public bool AllowFuzzyChanges { get; set; }
                
        /// <summary>
        /// OnLoad event.
        /// </summary>
        /// <param name="e">Event arguments.</param>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // Strings are reloaded here because the control texts set below are looked up through
            // m_strings.
            m_strings.LoadStrings();
            
            // Only the first request seeds the controls from the cookie or the defaults. On a
            // postback, the values the user posted and the view state carry the current choices
            // instead.
            if (!Page.IsPostBack)
            {
                // The child fields are null until CreateChildControls runs, so it must be forced
                // before they are touched.
                EnsureChildControls();
                
                m_enableTextSearch.Text = m_strings.GetString("STR_TEXT");
                m_enableNameSearch.Text = m_strings.GetString("STR_ENTRY_NAMES");
                m_enableFieldSearch.Text = m_strings.GetString("STR_FIELDS");
                m_enableAnnSearch.Text = m_strings.GetString("STR_ANNOTATIONS");
                m_enableFuzzySearch.Text = m_strings.GetString("STR_USE_FUZZY_SEARCH");
                                 
                // Returns the saved options for this repository, or the configured defaults when
                // nothing usable is saved.
                Dictionary<string, string> qsOptions = GetQuickSearchOptions();

                m_enableTextSearch.Checked = qsOptions.ContainsKey(TEXT_STRING_KEY) && (string.Equals(qsOptions[TEXT_STRING_KEY], "1"));
                m_enableNameSearch.Checked = qsOptions.ContainsKey(ENTRY_NAME_STRING_KEY) && (string.Equals(qsOptions[ENTRY_NAME_STRING_KEY], "1"));
                m_enableFieldSearch.Checked = qsOptions.ContainsKey(FIELD_STRING_KEY) && (string.Equals(qsOptions[FIELD_STRING_KEY], "1"));
                m_enableAnnSearch.Checked = qsOptions.ContainsKey(ANNOTATIONS_STRING_KEY) && (string.Equals(qsOptions[ANNOTATIONS_STRING_KEY], "1"));
                // Unlike the other keys, fuzzy counts as on for any value except "0", as long as
                // the key exists.
                m_enableFuzzySearch.Checked = qsOptions.ContainsKey(FUZZY_STRING_KEY) && !string.Equals(qsOptions[FUZZY_STRING_KEY], "0");
                
                // Make the text boxes a little lower so they are next to the buttons.
                m_fuzzyPercentageTextBox.Style[HtmlTextWriterStyle.MarginTop] = "2px";
                m_fuzzyLettersTextBox.Style[HtmlTextWriterStyle.MarginTop] = "2px";

                if (m_enableFuzzySearch.Checked)
                {
                    m_fuzzyLetters.Enabled = true;
                    m_fuzzyPercentage.Enabled = true;
                    m_fuzzyPercentageTextBox.Enabled = true;
                    m_fuzzyLettersTextBox.Enabled = true;

                    // "1_Percentage_25" splits into ["1", "Percentage", "25"]. The mode is element
                    // 1 and the number is element 2. Shorter values leave both radio buttons
                    // unchecked.
                    string[] fuzzySelection = qsOptions[FUZZY_STRING_KEY].Split("_".ToCharArray(), System.StringSplitOptions.RemoveEmptyEntries);

                    if (fuzzySelection.Length >= 3)
                    {
                        if (string.Equals(fuzzySelection[1], PERCENTAGE_STRING, System.StringComparison.InvariantCultureIgnoreCase))
                        {
                            m_fuzzyPercentage.Checked = true;
                            m_fuzzyPercentageTextBox.Text = fuzzySelection[2];
                        }
                        else if (string.Equals(fuzzySelection[1], LETTERS_STRING, System.StringComparison.InvariantCultureIgnoreCase))
                        {
                            m_fuzzyLetters.Checked = true;
                            m_fuzzyLettersTextBox.Text = fuzzySelection[2];
                        }
                    }
                }                
            }
        }

        /// <summary>
        /// Builds the option dictionary for one connection. It reads the cookie subkey that matches
        /// CreateKey(conn). If there is no cookie, or if the saved entry turns on none of the four
        /// search types, the dictionary is replaced by the connection's configured types. With a
        /// null conn or page the cookie is never read, so the defaults apply.
        /// </summary>
        public static Dictionary<string, string> GetQuickSearchOptions(WLConnection conn, System.Web.UI.Page formPage)
        {
            Dictionary<string, string> qsOptions = new Dictionary<string, string>();
            HttpCookie qsCookie = null;

            // Because qsCookie stays null when conn is null, CreateKey(conn) below is only reached
            // with a non-null connection.
            if (conn != null && formPage != null)
                qsCookie = formPage.Request.Cookies[COOKIE_NAME];

            if (qsCookie == null)
            {
                GetQuickSearchOptionsFromConnection(qsOptions, conn);                                    
                return qsOptions;
            }
            
            // The raw cookie value holds its subkeys as "key=value" pairs joined by "&". CreateKey
            // replaces "&" in repository names so that a key cannot break this split.
            string[] perKeyQsOptions = qsCookie.Value.Split("&".ToCharArray(), System.StringSplitOptions.RemoveEmptyEntries);

            foreach (string keyQsOptionSet in perKeyQsOptions)
            {
                string[] qsOptionElements = keyQsOptionSet.Split("=".ToCharArray(), System.StringSplitOptions.RemoveEmptyEntries);
                // Only the subkey for this repository is parsed, and entries for other
                // repositories are skipped.
                if (string.Equals(qsOptionElements[0], CreateKey(conn)))
                {
                    // The subkey value is a list of space-separated "name:value" pairs.
                    string[] qsOptionPairs = qsOptionElements[1].Split(" ".ToCharArray(), System.StringSplitOptions.RemoveEmptyEntries);
                    foreach (string qsOptionPair in qsOptionPairs)
                    {
                        // Splitting on ":" keeps element 1 as the value, and a pair without ":" is
                        // skipped. A name repeated within one entry makes Add throw.
                        string[] qsOptionValues = qsOptionPair.Split(":".ToCharArray());
                        if (qsOptionValues.Length < 2)
                            continue;
                        qsOptions.Add(qsOptionValues[0], qsOptionValues[1]);
                    }
                }
            }
            
            // If no search type is "1", the configured defaults replace everything, including the
            // fuzzy setting. For example, "text:0 entry:0 field:0 annotations:0 fuzzy:1_Letters_2"
            // comes back as the configured types with no fuzzy key.
            if ((!qsOptions.ContainsKey(TEXT_STRING_KEY) || !string.Equals(qsOptions[TEXT_STRING_KEY], "1"))
                && (!qsOptions.ContainsKey(ENTRY_NAME_STRING_KEY) || !string.Equals(qsOptions[ENTRY_NAME_STRING_KEY], "1"))
                && (!qsOptions.ContainsKey(FIELD_STRING_KEY) || !string.Equals(qsOptions[FIELD_STRING_KEY], "1"))
                && (!qsOptions.ContainsKey(ANNOTATIONS_STRING_KEY) || !string.Equals(qsOptions[ANNOTATIONS_STRING_KEY], "1")))
            {
                GetQuickSearchOptionsFromConnection(qsOptions, conn);                    
            }
            
            return qsOptions;
        }

        /// <summary>
        /// Fills qsOptions with search types only, and clears it first. With a connection and a
        /// matching virtual directory, the types come from that directory's QuickSearchTypes
        /// letters. Otherwise text and entry-name search are turned on.
        /// </summary>
        private static void GetQuickSearchOptionsFromConnection(Dictionary<string, string> qsOptions, WLConnection conn)
        {
            WLConfigUtility.WLVirtualDirectory wlVD = null;
            // The account is looked up from the connection name, and then the configured virtual
            // directory for this application. When no directory matches, wlVD is left null.
            if (conn != null)
                WLConfigUtility.WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(conn.Name)).TryGetWLVirtualDirectory(WLConfigUtility.WLConfigHelper.GetVirtualDirectoryName(), out wlVD);
            // This function should not be called with a null conn, but checking just in case
            if (conn == null || wlVD == null) // no connection or virtual dir for searching
            {
                // Clearing before adding avoids duplicate-key exceptions when the caller's
                // dictionary already holds cookie values.
                qsOptions.Clear();
                qsOptions.Add(TEXT_STRING_KEY, "1");
                qsOptions.Add(ENTRY_NAME_STRING_KEY, "1");
                return;
            }
            
            qsOptions.Clear();
            // The letters are matched case-insensitively and in any order. For example, "te"
            // becomes text:1 and entry:1, and F and A stay absent, which the readers treat as off.
            string quickOpts = wlVD.QuickSearchTypes.ToUpper();
            if (quickOpts.Contains("T"))
                qsOptions.Add(TEXT_STRING_KEY, "1");
            if (quickOpts.Contains("E"))
                qsOptions.Add(ENTRY_NAME_STRING_KEY, "1");
            if (quickOpts.Contains("F"))
                qsOptions.Add(FIELD_STRING_KEY, "1");
            if (quickOpts.Contains("A"))
                qsOptions.Add(ANNOTATIONS_STRING_KEY, "1");
        }

        private Dictionary<string, string> GetQuickSearchOptions()
        {
            return GetQuickSearchOptions(Connection, Page);
        }

        /// <summary>
        /// Runs after all postback change events, so the saved cookie reflects every edit made in
        /// this request.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            // These enabled states hold while SaveValuesToCookie runs. SetControlEnabled then
            // recomputes them from the Allow flags and the text checkbox, and those recomputed
            // states are what renders.
            m_fuzzyPercentage.Enabled = m_enableFuzzySearch.Checked;
            m_fuzzyLetters.Enabled = m_enableFuzzySearch.Checked;
            m_fuzzyPercentageTextBox.Enabled = m_fuzzyPercentage.Checked && m_enableFuzzySearch.Checked;
            m_fuzzyLettersTextBox.Enabled = m_fuzzyLetters.Checked && m_enableFuzzySearch.Checked;

            // Saving happens on every request, including the first, so the cookie's expiry is
            // pushed one year ahead each time.
            SaveValuesToCookie();

            // Applied last, so that visibility and enabled state depend on the final checked
            // values.
            SetControlEnabled();
        }

        /// <summary>
        /// Shows only the groups the page allows. The header shows when either group is allowed.
        /// </summary>
        private void SetControlEnabled()
        {
            m_SectionHeader.Visible = AllowQuickSearchChanges || AllowFuzzyChanges;
            m_quickSearchLabel.Visible = AllowQuickSearchChanges;

            m_enableTextSearch.Visible = AllowQuickSearchChanges;
            m_enableNameSearch.Visible = AllowQuickSearchChanges;
            m_enableFieldSearch.Visible = AllowQuickSearchChanges;
            m_enableAnnSearch.Visible = AllowQuickSearchChanges;

            // Fuzzy options stay editable only while text search is checked, because the state of
            // the text checkbox is part of every fuzzy condition.
            m_enableFuzzySearch.Enabled = AllowFuzzyChanges && m_enableTextSearch.Checked;
            m_fuzzyPercentage.Enabled = AllowFuzzyChanges && m_enableFuzzySearch.Checked && m_enableTextSearch.Checked;
            m_fuzzyLetters.Enabled = AllowFuzzyChanges && m_enableFuzzySearch.Checked && m_enableTextSearch.Checked;
            m_fuzzyPercentageTextBox.Enabled = AllowFuzzyChanges && m_enableFuzzySearch.Checked && m_enableTextSearch.Checked;
            m_fuzzyLettersTextBox.Enabled = AllowFuzzyChanges && m_enableFuzzySearch.Checked && m_enableTextSearch.Checked;

            m_fuzzyOptionsLabel.Visible = AllowFuzzyChanges;
            m_enableFuzzySearch.Visible = AllowFuzzyChanges;
            m_fuzzyPercentage.Visible = AllowFuzzyChanges;
            m_fuzzyLetters.Visible = AllowFuzzyChanges;
            m_fuzzyPercentageTextBox.Visible = AllowFuzzyChanges;
            m_fuzzyLettersTextBox.Visible = AllowFuzzyChanges;            
        }

        /// <summary>
        /// A letters count from 0 to 9 is accepted, which matches MaxLength 1 on its text box.
        /// </summary>
        private bool IsLettersTBValid()
        {
            return IsValueInRange(m_fuzzyLettersTextBox.Text, 0, 9);
        }

        private bool IsPercentageTBValid()
        {
            return IsValueInRange(m_fuzzyPercentageTextBox.Text, 0, 99);
        }

        /// <summary>
        /// Returns true only for a string that parses as an int within [low, high] inclusive. For
        /// example, "7" with range 0 to 9 is true, and "12" or "abc" is false.
        /// </summary>
        private bool IsValueInRange(string value, int low, int high)
        {
            if (string.IsNullOrEmpty(value))
                return false;

            int left = 0;
            // int.TryParse accepts surrounding whitespace, which is why the saved text is trimmed.
            if (!int.TryParse(value, out left))
                return false;

            if (left < low || left > high)
                return false;

            return true;
        }

        /// <summary>
        /// Builds the child controls in render order, inside DisplayDiv. The fuzzy inputs start
        /// disabled and empty, every input posts back automatically, and change handlers are wired
        /// up. OnLoad and PreRender then set values and states on these instances.
        /// </summary>
        protected override void CreateChildControls()
        {
            // Load strings

            m_strings.LoadStrings();

            // Call base method

            base.CreateChildControls();

            // Allocate controls

            m_enableTextSearch = new CheckBox();
            m_enableNameSearch = new CheckBox();
            m_enableFieldSearch = new CheckBox();
            m_enableAnnSearch = new CheckBox();

            // The three labels are raw HTML literals that carry the localized text, and their
            // Visible flags are switched in SetControlEnabled.
            m_SectionHeader = new LiteralControl(String.Format("<div class='MyWebLinkTypeLabel' style='margin-top:4px'>{0}</div>", m_strings.GetString("STR_QUICK_SEARCH_OPTIONS")));
            m_quickSearchLabel = new LiteralControl(String.Format("<div class='MyWebLinkInfo'>{0}</div>", m_strings.GetString("STR_ENABLE_SEARCH_TYPES")));
            m_fuzzyOptionsLabel = new LiteralControl(String.Format("<div class='MyWebLinkInfo' style=\"margin-top:5px\">{0}</div>", m_strings.GetString("STR_FUZZY_OPTIONS")));
            
            m_enableFuzzySearch = new CheckBox();
            m_fuzzyPercentage = new RadioButton();
            m_fuzzyLetters = new RadioButton();
            m_fuzzyPercentageTextBox = new TextBox();
            m_fuzzyLettersTextBox = new TextBox();

            // The shared group name makes the browser allow only one fuzzy mode at a time.
            m_fuzzyPercentage.GroupName = "fuzzyType";
            m_fuzzyPercentage.Style[HtmlTextWriterStyle.MarginLeft] = "10px";
            m_fuzzyLetters.GroupName = "fuzzyType";
            m_fuzzyLetters.Style[HtmlTextWriterStyle.MarginLeft] = "10px";

            m_fuzzyPercentage.Text = m_strings.GetString("STR_PERCENTAGE_OF_WORD");
            m_fuzzyLetters.Text = m_strings.GetString("STR_NUMBER_OF_LETTERS");

            // The widths and MaxLength values of 2 and 1 limit input to the ranges checked by the
            // IsValid methods.
            m_fuzzyPercentageTextBox.Width = new Unit(30);
            m_fuzzyPercentageTextBox.MaxLength = 2;
            m_fuzzyPercentageTextBox.Style[HtmlTextWriterStyle.MarginLeft] = "3px";

            m_fuzzyLettersTextBox.Width = new Unit(30);
            m_fuzzyLettersTextBox.MaxLength = 1;
            m_fuzzyLettersTextBox.Style[HtmlTextWriterStyle.MarginLeft] = "3px";

            // The order of these additions is the order in which the controls render.
            DisplayDiv.Controls.Add(m_SectionHeader);
            DisplayDiv.Controls.Add(m_quickSearchLabel);
            DisplayDiv.Controls.Add(m_enableTextSearch);
            DisplayDiv.Controls.Add(m_enableNameSearch);
            DisplayDiv.Controls.Add(m_enableFieldSearch);
            DisplayDiv.Controls.Add(m_enableAnnSearch);

            DisplayDiv.Controls.Add(m_fuzzyOptionsLabel);
            DisplayDiv.Controls.Add(m_enableFuzzySearch);
            DisplayDiv.Controls.Add(new LiteralControl("<br />"));

            DisplayDiv.Controls.Add(m_fuzzyPercentage);
            DisplayDiv.Controls.Add(m_fuzzyPercentageTextBox);
            DisplayDiv.Controls.Add(new LiteralControl("<br />"));

            DisplayDiv.Controls.Add(m_fuzzyLetters);
            DisplayDiv.Controls.Add(m_fuzzyLettersTextBox);
            
            // Disabled until OnLoad or a handler finds fuzzy search switched on.
            m_fuzzyLetters.Enabled = false;
            m_fuzzyPercentage.Enabled = false;
            m_fuzzyPercentageTextBox.Enabled = false;
            m_fuzzyLettersTextBox.Enabled = false;

            m_fuzzyPercentageTextBox.Text = string.Empty;
            m_fuzzyLettersTextBox.Text = string.Empty;

            // Every change posts back immediately, so PreRender saves the cookie after each edit.
            m_enableTextSearch.AutoPostBack = true;
            m_enableNameSearch.AutoPostBack = true;
            m_enableFieldSearch.AutoPostBack = true;
            m_enableAnnSearch.AutoPostBack = true;
            
            m_enableFuzzySearch.AutoPostBack = true;
            m_fuzzyPercentage.AutoPostBack = true;
            m_fuzzyLetters.AutoPostBack = true;
            m_fuzzyPercentageTextBox.AutoPostBack = true;
            m_fuzzyLettersTextBox.AutoPostBack = true;

            m_enableTextSearch.Style[HtmlTextWriterStyle.MarginRight] = "3px";
            m_enableNameSearch.Style[HtmlTextWriterStyle.MarginRight] = "3px";
            m_enableFieldSearch.Style[HtmlTextWriterStyle.MarginRight] = "3px";
            m_enableAnnSearch.Style[HtmlTextWriterStyle.MarginRight] = "3px";

            // The four search-type handlers are empty. Their changes take effect only through the
            // Checked values read in PreRender.
            m_enableTextSearch.CheckedChanged += new EventHandler(m_enableTextSearch_CheckedChanged);
            m_enableNameSearch.CheckedChanged += new EventHandler(m_enableNameSearch_CheckedChanged);
            m_enableFieldSearch.CheckedChanged += new EventHandler(m_enableFieldSearch_CheckedChanged);
            m_enableAnnSearch.CheckedChanged += new EventHandler(m_enableAnnSearch_CheckedChanged);

            m_enableFuzzySearch.CheckedChanged += new EventHandler(this.m_enableFuzzySearch_CheckedChanged);
            m_fuzzyPercentage.CheckedChanged += new EventHandler(this.m_fuzzyPercentage_CheckedChanged);
            m_fuzzyLetters.CheckedChanged += new EventHandler(this.m_fuzzyLetters_CheckedChanged);

            m_fuzzyPercentageTextBox.TextChanged += new EventHandler(this.m_fuzzyPercentageTextBox_TextChanged);
            m_fuzzyLettersTextBox.TextChanged += new EventHandler(this.m_fuzzyLettersTextBox_TextChanged);
        }

        /// <summary>
        /// Shared by the fuzzy radio and text-box handlers. It enables the fuzzy inputs and empties
        /// the text box of whichever mode is not selected, so only one number stays.
        /// </summary>
        private void onFuzzyValuesChanged()
        {
            m_fuzzyLetters.Enabled = true;
            m_fuzzyPercentage.Enabled = true;
            m_fuzzyPercentageTextBox.Enabled = true;
            m_fuzzyLettersTextBox.Enabled = true;

            if (!m_fuzzyLetters.Checked)
            {
                m_fuzzyLettersTextBox.Text = string.Empty;
            }
            if (!m_fuzzyPercentage.Checked)
            {
                m_fuzzyPercentageTextBox.Text = string.Empty;
            }
        }

        private void m_fuzzyLettersTextBox_TextChanged(object sender, EventArgs e)
        {
            onFuzzyValuesChanged();
        }

        void m_fuzzyPercentageTextBox_TextChanged(object sender, EventArgs e)
        {
            onFuzzyValuesChanged();
        }

        void m_fuzzyLetters_CheckedChanged(object sender, EventArgs e)
        {
            onFuzzyValuesChanged();
        }

        void m_fuzzyPercentage_CheckedChanged(object sender, EventArgs e)
        {
            onFuzzyValuesChanged();
        }

        /// <summary>
        /// Turning fuzzy off disables and clears every fuzzy input. Turning it on enables them and
        /// fills in a mode and numbers through SetFuzzyOptions.
        /// </summary>
        void m_enableFuzzySearch_CheckedChanged(object sender, EventArgs e)
        {
            if (!m_enableFuzzySearch.Checked)
            {
                m_fuzzyLetters.Enabled = false;
                m_fuzzyPercentage.Enabled = false;
                m_fuzzyPercentageTextBox.Enabled = false;
                m_fuzzyLettersTextBox.Enabled = false;

                m_fuzzyLetters.Checked = false;
                m_fuzzyPercentage.Checked = false;
                m_fuzzyPercentageTextBox.Text = string.Empty;
                m_fuzzyLettersTextBox.Text = string.Empty;
            }
            else
            {
                m_fuzzyLetters.Enabled = true;
                m_fuzzyPercentage.Enabled = true;
                m_fuzzyPercentageTextBox.Enabled = true;
                m_fuzzyLettersTextBox.Enabled = true;
                SetFuzzyOptions();
            }
        }

        /// <summary>
        /// Picks a fuzzy mode and numbers from a dictionary filled by
        /// GetQuickSearchOptionsFromConnection. An empty number falls back to the default, and the
        /// text box for the other mode gets its default.
        /// </summary>
        private void SetFuzzyOptions()
        {
            Dictionary<string, string> qsOptions = new Dictionary<string, string>();
            GetQuickSearchOptionsFromConnection(qsOptions, Connection);
            string[] fuzzySelection = null;

            if (qsOptions.ContainsKey(FUZZY_STRING_KEY))
                fuzzySelection = qsOptions[FUZZY_STRING_KEY].Split("_".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

            if (fuzzySelection != null && fuzzySelection.Length >= 3)
            {
                if (string.Equals(fuzzySelection[1], PERCENTAGE_STRING, StringComparison.InvariantCultureIgnoreCase))
                {
                    m_fuzzyLetters.Checked = false;
                    m_fuzzyPercentage.Checked = true;                    
                    m_fuzzyPercentageTextBox.Text = string.IsNullOrEmpty(fuzzySelection[2]) ? m_defaultFuzzyPercentage.ToString() : fuzzySelection[2];
                    m_fuzzyLettersTextBox.Text = m_defaultFuzzyLetters.ToString();
                }
                else if (string.Equals(fuzzySelection[1], LETTERS_STRING, StringComparison.InvariantCultureIgnoreCase))
                {
                    m_fuzzyLetters.Checked = true;
                    m_fuzzyPercentage.Checked = false;                    
                    m_fuzzyLettersTextBox.Text = string.IsNullOrEmpty(fuzzySelection[2]) ? m_defaultFuzzyLetters.ToString() : fuzzySelection[2];
                    m_fuzzyPercentageTextBox.Text = m_defaultFuzzyPercentage.ToString();
                }
            }
            else
            {
                // With no usable fuzzy entry, percentage mode is selected with 25, and the letters
                // box is set to 1.
                m_fuzzyLetters.Checked = false;
                m_fuzzyPercentage.Checked = true;
                m_fuzzyPercentageTextBox.Text = m_defaultFuzzyPercentage.ToString();
                m_fuzzyLettersTextBox.Text = m_defaultFuzzyLetters.ToString();
            }
        }

        void m_enableAnnSearch_CheckedChanged(object sender, EventArgs e)
        {
        }

        void m_enableFieldSearch_CheckedChanged(object sender, EventArgs e)
        {
        }

        void m_enableNameSearch_CheckedChanged(object sender, EventArgs e)
        {
        }

        void m_enableTextSearch_CheckedChanged(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Writes this repository's current choices into its subkey of the shared cookie, for one
        /// year. When neither group may be changed, the whole cookie is expired instead.
        /// </summary>
        private void SaveValuesToCookie()
        {
            // If both options to be changed are disabled, then there is nothing to save
            // We also need to remove the cookie so defaults will be used.
            if (!AllowQuickSearchChanges && !AllowFuzzyChanges)
            {
                // Removing the cookie from the request means later reads in this request see no
                // cookie and use the defaults.
                Page.Request.Cookies.Remove(CookieName);
                HttpCookie expiredCookie = new HttpCookie(CookieName);
                // An expiry in the past tells the browser to delete the cookie.
                expiredCookie.Expires = DateTime.Now.AddDays(-1);
                // The path matches the one given to saved cookies on localhost, so the browser
                // applies the expiry to that same cookie.
                if (Page.Request.Url.Host == "localhost")
                {
                    expiredCookie.Path = Page.Request.ApplicationPath;
                }
                Page.Response.Cookies.Add(expiredCookie);
                return;
            }

            // Starting from the incoming cookie keeps the subkeys of other repositories when this
            // one is rewritten.
            HttpCookie qsCookie = Page.Request.Cookies[CookieName];
            if (qsCookie == null)
            {
                qsCookie = new HttpCookie(CookieName);
                qsCookie.HttpOnly = true;
            }

            // "0" means fuzzy is off. Otherwise the value is "1_mode_number", and an invalid box
            // is replaced by the default. For example, letters mode with "x" is saved as
            // "1_Letters_1".
            string fuzzyOpts = string.Empty;
            if (!m_enableFuzzySearch.Checked)
            {
                fuzzyOpts = "0";
            }
            else if (m_fuzzyLetters.Checked)
            {
                fuzzyOpts = string.Format("{0}_{1}_{2}", "1", LETTERS_STRING, IsLettersTBValid() ? m_fuzzyLettersTextBox.Text.Trim() : m_defaultFuzzyLetters.ToString());
            }
            else
            {
                fuzzyOpts = string.Format("{0}_{1}_{2}", "1", PERCENTAGE_STRING, IsPercentageTBValid() ? m_fuzzyPercentageTextBox.Text.Trim() : m_defaultFuzzyPercentage.ToString());
            }
            
            // Produces "text:1 entry:1 field:0 annotations:0 fuzzy:1_Percentage_25", which is the
            // format parsed by GetQuickSearchOptions.
            string qsOptions = string.Format("{5}:{0} {6}:{1} {7}:{2} {8}:{3} {9}:{4}",
                m_enableTextSearch.Checked ? "1" : "0",
                m_enableNameSearch.Checked ? "1" : "0",
                m_enableFieldSearch.Checked ? "1" : "0",
                m_enableAnnSearch.Checked ? "1" : "0",
                fuzzyOpts,
                TEXT_STRING_KEY, ENTRY_NAME_STRING_KEY, FIELD_STRING_KEY, ANNOTATIONS_STRING_KEY, FUZZY_STRING_KEY);
            
            // One subkey per repository, so several repositories can share the single cookie.
            qsCookie.Values[CreateKey(Connection)] = qsOptions;
            qsCookie.Expires = DateTime.Now.AddYears(1);

            // Fix bug with cookies traveling up path.
            if (Page.Request.Url.Host == "localhost")
            {
                // On localhost the cookie is limited to the application path.
                qsCookie.Path = Page.Request.ApplicationPath;
            }

            Page.Response.Cookies.Add(qsCookie);
        }

        /// <summary>
        /// Builds the subkey as "ServerName:RepositoryName", for example "srv:Repo". Any "&amp;"
        /// becomes "-", because "&amp;" separates subkeys in the cookie value.
        /// </summary>
        private static string CreateKey(WLConnection Conn)
        {
            string sKey;
            sKey = Conn.Session.Repository.ServerName + ":" + Conn.Session.Repository.Name;
            sKey = sKey.Replace("&", "-");
            return sKey;
        }

        #region "Properties"        
        [Category("Behavior"), DefaultValue(true)]
        public bool AutoSave
        {
            get
            {
                return (m_AutoSave);
            }
            set
            {
                m_AutoSave = value;
            }
        }

        /// <summary>
        /// Always returns COOKIE_NAME and has no setter.
        /// </summary>
        [Category("Behavior"), DefaultValue(true)]
        public string CookieName
        {
            get
            {
                return (COOKIE_NAME);
            }
        }              
        #endregion
    }
}
