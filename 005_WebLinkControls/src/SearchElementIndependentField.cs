/*
 * Offers a drop-down of repository fields, optionally limited to a comma-separated list of names,
 * and adds one FieldInput per chosen field; GetSearchCommand combines those inputs into one query.
 * The drop-down is filled on the first request in OnLoad and rebuilt in OnPreRender after
 * TemplatesInList is assigned, and TemplateDisplayed preselects an entry by its text. The number
 * of FieldInput controls is kept in view state, so LoadViewState can recreate empty inputs on each
 * postback before their own state is restored. The selection handler, the reset button and Reset
 * each update that count, and GetSearchCommand reads the inputs in m_FieldDiv in order.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Web.UI.WebControls;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using Util;

namespace WebLinkControls
{
    internal class SearchElementIndependentField : SearchElement
    {
        #region Webcontrol variables

        /// <summary>
        /// This is the field name to preselect, matched against the drop-down item text rather than
        /// its value.
        /// </summary>
        private string m_FieldDisplayed;
        /// <summary>
        /// These are the field names allowed in the drop-down. An empty list means no restriction,
        /// so every repository field is offered.
        /// </summary>
        private ArrayList m_FieldsInList;
        /// <summary>
        /// OnPreRender clears both flags at its end, so each change takes effect once.
        /// </summary>
        private bool hasChangedFieldDisplayed; //the field that is displayed has been changed
        private bool hasChangedFieldsInList; //the preselected fields have been changed

        private HtmlGenericControl m_FieldDiv;
        private LiteralControl m_independentFieldPrompt;
        private DropDownList m_fieldDropDown;
        private Button m_bttnReset;

        /// <summary>
        /// Setting this raises hasChangedFieldDisplayed even when the value is unchanged, so
        /// OnPreRender selects the matching item again.
        /// </summary>
        public string TemplateDisplayed { get { return m_FieldDisplayed; } set { hasChangedFieldDisplayed = true; m_FieldDisplayed = value; } } 

        public string TemplatesInList
        {   
            set 
            {
                // The flag is set even for null or empty input, which clears the list and makes
                // the next rebuild offer every field.
                hasChangedFieldsInList = true;
                m_FieldsInList.Clear();
                if (!string.IsNullOrEmpty(value)) 
                {
                    // Names are split on commas without trimming, so "A, B" gives "A" and " B".
                    string[] FieldNames = value.Split(',');
                    int nNames = (FieldNames == null) ? 0 : FieldNames.Length;
                    for (int i = 0; i < nNames; i++)
                    {
                        m_FieldsInList.Add(FieldNames[i]);
                    }
                   
                }
                m_FieldsInList.TrimToSize();      
            }
        }

        /// <summary>
        /// FieldInList follows the same comma rule as TemplatesInList, and null leaves the list
        /// empty. Both flags start false, so the first OnPreRender does not rebuild the list that
        /// OnLoad has just filled.
        /// </summary>
        internal SearchElementIndependentField(SearchForm MyForm, string FieldDisplayed, string FieldInList)
            : base(MyForm)
        {
            m_FieldDisplayed = FieldDisplayed;
            m_FieldsInList = new ArrayList();
            // Only null is skipped here. An empty string splits into one empty name, which leaves
            // the list with a single entry "".
            if (FieldInList != null)
            {
                string[] FieldNames = FieldInList.Split(',');
                int nNames = (FieldNames == null) ? 0 : FieldNames.Length;
                for (int i = 0; i < nNames; i++)
                {
                    m_FieldsInList.Add(FieldNames[i]);
                }
            }
            m_FieldsInList.TrimToSize();
            hasChangedFieldDisplayed = false;
            hasChangedFieldsInList = false;
        }

        #endregion
        #region ViewState Members

        /// <summary>
        /// This is the number of FieldInput controls under m_FieldDiv, which LoadViewState reads to
        /// rebuild them. The getter casts the stored value directly, so LoadViewState checks the
        /// key for null before using it.
        /// </summary>
        private int IndependentFieldCount
        {
            get
            {
                
                return (int)(ViewState["IndependentFieldCount"]);
            }
            set
            {
                ViewState["IndependentFieldCount"] = value;

            }
        }

        #endregion
        #region Control Overrides

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // The prompt and the drop-down are made visible on every render.
            m_independentFieldPrompt.Visible = true;
            m_fieldDropDown.Visible = true;
       		// The rebuild runs only when the list changed and a connection exists; with an empty
       		// list every field is offered.
       		if(hasChangedFieldsInList && m_SearchForm.Connection != null)
			{
		        try
			    {
                    #region Populate field drop-down

                    bool hasAvailableFields = m_FieldsInList.Count > 0;

                    if (hasChangedFieldsInList)
                    {
                        // Clearing and re-adding the prompt keeps index 0 as the "choose a field"
                        // item with value "0", which the selection handler and Reset depend on.
                        m_fieldDropDown.Items.Clear();
                        m_fieldDropDown.Items.Add(new ListItem(m_strings.GetString("STR_CHOOSE_FIELD"), "0"));
                        m_fieldDropDown.Items[0].Attributes["style"] = "font-weight:600";

                        // Each item's text is the field name and its value is the field id as a
                        // string; the selection handler reads the id back from the value.
                        Obnevio.RepositoryAccess.FieldInfoReader fields = Obnevio.RepositoryAccess.Field.EnumAll(m_SearchForm.Connection.Session);
                        foreach (Obnevio.RepositoryAccess.FieldInfo field in fields)
                        {
                            // Only show the field in list if it's on the preselected fields list, or there is no preselected fields list
                            if (!hasAvailableFields || m_FieldsInList.Contains(field.Name))
                            {
                                m_fieldDropDown.Items.Add(new ListItem(field.Name, Convert.ToString(field.Id)));
                            }
                        }
                    }
                    #endregion
			    }
			    catch (Exception ex)
			    {
				    // The message is escaped for a JavaScript string, shown as a browser alert and
				    // logged, and rendering continues with whatever items were already added.
				    Controls.Add(new LiteralControl("<script language=" + "javascript" + ">alert(\"" + ex.Message.JSEscape() + "\");</script>"));
				    WLConfigUtility.Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.Error);
			    }
            
            }
            
            // The selection is repeated after a rebuild because clearing the items drops the
            // previous one. For example, TemplatesInList "Amount,Date" with TemplateDisplayed
            // "Date" selects the item whose text is "Date"; a name that is not in the list makes
            // FindByText return null, and nothing is selected here.
            if ( hasChangedFieldDisplayed || hasChangedFieldsInList )            
            {
                
                if (!string.IsNullOrEmpty(m_FieldDisplayed))
                {
                    ListItem fieldListItem = m_fieldDropDown.Items.FindByText(m_FieldDisplayed);
                    if (fieldListItem != null)
                    {
                        m_fieldDropDown.SelectedValue = fieldListItem.Value;
                    }
                }
            }
            hasChangedFieldDisplayed = false;
            hasChangedFieldsInList = false;
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            m_independentFieldPrompt = new LiteralControl();

            m_fieldDropDown = new DropDownList();
            // Index 0 is a bold prompt with value "0", and later code treats index 0 or value "0"
            // as meaning no field is chosen.
            m_fieldDropDown.Items.Add(new ListItem(m_strings.GetString("STR_CHOOSE_FIELD"), "0"));
            m_fieldDropDown.Items[0].Attributes["style"] = "font-weight:600";
            m_fieldDropDown.Width = Unit.Pixel(210);
            // When the selection changes, the handler adds a FieldInput for the chosen field.
            m_fieldDropDown.SelectedIndexChanged += new EventHandler(m_fieldDD_SelectedIndexChanged);
            Wcag.Fix(m_fieldDropDown);

            m_FieldDiv = new HtmlGenericControl("div");

            m_bttnReset = new Button();
            // The CSS classes are appended to any class already present.
            m_bttnReset.Attributes["class"] = m_bttnReset.Attributes["class"] + " btn btn-neutral ResetFieldButton";
            m_bttnReset.Text = m_strings.GetString("STR_RESET");
            m_bttnReset.Click += new EventHandler(m_resetBttnPressed);


            // m_FieldDiv sits between the drop-down and the reset button and holds only FieldInput
            // controls; GetSearchCommand and the selection handler cast every child to FieldInput.
            CriteriaDiv.Controls.Add(m_independentFieldPrompt);
            CriteriaDiv.Controls.Add(m_fieldDropDown);
            CriteriaDiv.Controls.Add(m_FieldDiv);
            CriteriaDiv.Controls.Add(m_bttnReset);
            
        }

        /// <summary>
        /// This adds as many empty FieldInput controls as were saved, in order, so each one can
        /// receive its own view state by position when child state loads.
        /// </summary>
        protected override void LoadViewState(object savedState)
        {
            base.LoadViewState(savedState);
            // EnsureChildControls creates m_FieldDiv before inputs are added to it.
            EnsureChildControls();
            // With no saved count, no inputs have been created yet, so there is nothing to
            // rebuild.
            if (ViewState["IndependentFieldCount"] == null)
                return;

            // reload the field inputs
            for (int i = 0; i < IndependentFieldCount; i++)
            {
                FieldInput newinput = new FieldInput();
                m_FieldDiv.Controls.Add(newinput);
            }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // On postbacks the drop-down keeps its items from view state, so fields are fetched
            // only on the first request and only when a connection exists.
            if (!this.Page.IsPostBack && m_SearchForm.Connection != null)
            {
                try
                {
                    bool hasAvailableFields = m_FieldsInList.Count > 0;

                    Obnevio.RepositoryAccess.FieldInfoReader fields = Obnevio.RepositoryAccess.Field.EnumAll(m_SearchForm.Connection.Session);
                    foreach (Obnevio.RepositoryAccess.FieldInfo field in fields)
                    {
                        // Only show the field in list if it's on the preselected fields list, or there is no preselected fields list
                        if (!hasAvailableFields || m_FieldsInList.Contains(field.Name))
                        { 
                            m_fieldDropDown.Items.Add(new ListItem(field.Name, Convert.ToString(field.Id)));
                        }
                    }
                    // When a name is preselected, the matching item is chosen; otherwise index 0,
                    // the prompt, is selected once any field has been added.
                    if (m_FieldDisplayed != null && m_FieldDisplayed.Length > 0)
                    {
                        ListItem fieldListItem = m_fieldDropDown.Items.FindByText(m_FieldDisplayed);
                        if (fieldListItem != null)
                        {
                            m_fieldDropDown.SelectedValue = fieldListItem.Value;
                        }
                    }
                    else if (m_fieldDropDown.Items.Count > 1)
                    {
                        m_fieldDropDown.SelectedIndex = 0;
                    }
                    
                    m_fieldDropDown.Visible = true;
                        
                }
                catch (Obnevio.RepositoryAccess.ObnevioRepositoryException ex)
                {
                    // A disconnection is reported to the search form before the alert is shown.
                    if (WebLinkCommon.LFError.IsDisconnected(ex))
                    {
                        m_SearchForm.OnDisconnected(new EventArgs());
                    }
                    Controls.Add(new LiteralControl("<script language=" + "javascript" + ">alert(\"" + ex.Message.JSEscape() + "\");</script>"));
                    WLConfigUtility.Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.Error);
                }
                catch (Exception ex)
                {
                    Controls.Add(new LiteralControl("<script language=" + "javascript" + ">alert(\"" + ex.Message.JSEscape() + "\");</script>"));
                    WLConfigUtility.Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.Error);
                }
            }

            // The ?? operator gives an empty prompt if the string lookup returns null.
            m_independentFieldPrompt.Text = m_strings.GetString("STR_FIELD_NAME") ?? ""; 

        }

        #endregion
        #region Presentation overrides

        internal override string HelpStringKey
        {
            get{ return "STR_INDEPENDENT_FIELD_SEARCH_HELP"; }
        }

        internal override string TitleStringKey
        {
            get{ return "STR_INDEPENDENT_FIELD"; }
        }

        internal override string HelpButtonDescriptionKey
        {
            get { return "STR_INDEPENDENT_FIELD_SEARCH_HELP_BUTTON_DESCRIPTION"; }
        }

        internal override string CloseButtonDescriptionKey
        {
            get { return "STR_INDEPENDENT_FIELD_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
        }

        #endregion

        #region Server-side functions

        internal override SearchType Type
        {
            get
            {
                return StorageKey;
            }
        }

        /// <summary>Used to get a tag we can store searches against</summary>
        internal static SearchType StorageKey
        {
            get
            {
                return SearchType.IndependentFieldSearch;
            }
        }

        /// <summary>
        /// Builds the message from the configured minimum field count, capped at the FieldCount
        /// looked up for the selected value. For example, a minimum of 3 and a count of 2 give "2"
        /// and "s" as the two format arguments; with the prompt selected they are "0" and "".
        /// </summary>
        public string AllowRunErrMsg
        {
            get
            {
                //get the min number of fields to be selected for a template search

                //get vd configuration
                WLConfigUtility.WLVirtualDirectory configVD;
                string accId = WLConnectionManager.GetAccountId();
                WLConfigUtility.WLConfig configAcc = WLConfigUtility.WLConfigHelper.GetConfiguration(accId);
                configAcc.TryGetWLVirtualDirectory(WLConfigUtility.WLConfigHelper.GetVirtualDirectoryName(), out configVD);

                int templateFieldCount = 0;
                int minTemplateSearch = 0;
                if (this.m_fieldDropDown.SelectedValue != "0" && this.m_fieldDropDown.SelectedValue != "") 
                {
                    Obnevio.RepositoryAccess.TemplateInfo templateInfo = Obnevio.RepositoryAccess.Template.GetInfo(Convert.ToInt32(this.m_fieldDropDown.SelectedValue), this.m_SearchForm.Connection.Session);
                    templateFieldCount = templateInfo.FieldCount;
                    minTemplateSearch = Math.Min(configVD.MinFieldsInTemplateSearch, templateFieldCount);
                }
                return String.Format(m_strings.GetString("STR_MIN_FIELDS_TEMPLATE_SEARCH_ERR_FORMATTER"), minTemplateSearch.ToString(), minTemplateSearch > 1 ? "s" : "");
            }
        }

        public bool AllowRunSearch()
        {
            return true;
        }

        internal override string GetSearchCommand()
        {


            // Each input adds one comma-terminated term after "{[]:", and the last character is
            // then replaced by "}". For example, one indexed input named Amount with value 5 gives
            // {[]:[Amount]~="5"}.
            string FieldString = "{[]:";
            //aggregate information from fieldinputs
            foreach (FieldInput i in m_FieldDiv.Controls)
            {
                ArrayList values = i.Value;
                if (values.Count == 1)
                {
                    // Indexed fields use ~= and turn double quotes in the value into single
                    // quotes, while other fields use = and double them; field names always have
                    // their quotes doubled.
                    if (i.Indexed)
                        FieldString += "[" + i.Name.Replace("\"", "\"\"") + "]~=\"" + ((string)values[0]).Replace("\"", "'") + "\",";
                    else
                        FieldString += "[" + i.Name.Replace("\"", "\"\"") + "]=\"" + ((string)values[0]).Replace("\"", "\"\"") + "\",";
                }
                else if (values.Count == 2)
                {
                    // Two values are passed to FormDateQuery as a range, and inputs with any other
                    // number of values add no term.
                    FieldString += FormDateQuery("[" + i.Name.Replace("\"", "\"\"") + "]", (string)values[0], (string)values[1]) + ",";
                }
            }
            // If no input added a term, the character removed is the colon, which gives "{[]}".
            FieldString = FieldString.Substring(0, FieldString.Length - 1) + "}";

            return FieldString;
        }

        private void m_resetBttnPressed(object sender, EventArgs e)
        {

            // Setting the count to zero keeps LoadViewState from recreating the removed inputs on
            // the next postback.
            IndependentFieldCount = 0;
            m_FieldDiv.Controls.Clear();
            m_fieldDropDown.SelectedIndex = 0;
        }

        private void m_fieldDD_SelectedIndexChanged(object sender, EventArgs e)
        {
            EnsureChildControls();

            //kluge fix.  A field is being added twice, this stops that
            if (m_fieldDropDown.SelectedIndex == 0)
                return;


            string fieldName = m_fieldDropDown.SelectedItem != null ? m_fieldDropDown.SelectedItem.Text : string.Empty;

            if (string.IsNullOrEmpty(fieldName))
                return;

            //check to see if this field has already been added
            bool AddNewDateTime = true;

            // Matching is by exact field name, so choosing a field that is already present adds
            // nothing.
            foreach (FieldInput control in m_FieldDiv.Controls)
            {
                if (String.Equals(control.Name, fieldName))
                {
                    AddNewDateTime = false;
                    break;
                }
            }

            if (AddNewDateTime)
            {
                // The selected value is the field id written when the list was built.
                Obnevio.RepositoryAccess.FieldInfo field_info = Obnevio.RepositoryAccess.Field.GetInfo(Convert.ToInt32(m_fieldDropDown.SelectedValue), m_SearchForm.Connection.Session);
                FieldInput newinput = new FieldInput();
                // The input is added to m_FieldDiv before its properties are set, so the values
                // set next are tracked in its view state and survive the postbacks on which
                // LoadViewState recreates it empty.
                m_FieldDiv.Controls.Add(newinput);
                ArrayList vals = new ArrayList();
                foreach (string v in field_info.GetItemList())
                {
                    vals.Add(v);
                }

                newinput.List = vals;
                newinput.Name = field_info.Name;
                newinput.Type = field_info.FieldType;
                newinput.Independent = true;
                newinput.Indexed = field_info.IsIndexed;
                newinput.Show(true);

            }

            // The count is saved after every selection, including when no input was added.
            IndependentFieldCount = m_FieldDiv.Controls.Count;
        
        }

        internal override void Reset()
        {
            // Reset does the same as the reset button, after making sure the controls exist.
            EnsureChildControls();
            IndependentFieldCount = 0;
            m_FieldDiv.Controls.Clear();
            m_fieldDropDown.SelectedIndex = 0;
        }

        #endregion
    }
}
