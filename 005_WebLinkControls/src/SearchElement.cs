/*
 * Shared base for one panel of a search form. It builds a header with a localized title, a help
 * toggle and, when the owning form allows customization, a close button, plus a criteria area
 * where derived classes add their inputs. Derived classes supply string keys, a SearchType, their
 * part of the search command and a reset. Help visibility lives in view state and flips on the
 * help link's postback, while the close link raises DismissedSearch. OnLoad sets the title and the
 * first-request help state, and OnPreRender then shows or hides the help text.
 */
using Obnevio.RepositoryAccess;
using System;
using System.Text;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

/*
 * Abstract class that all elements, which
 * make up the search form, derive from
 */
namespace WebLinkControls
{
    internal abstract class SearchElement : WebControl, INamingContainer
    {
        /// <summary>
        /// The owning form, read for AllowCustomization when the header is built.
        /// </summary>
        protected SearchForm m_SearchForm;

        #region Controls
        protected HtmlGenericControl DisplayDiv;
        protected HtmlGenericControl HeaderDiv;
        protected HtmlGenericControl CriteriaDiv;
        protected HtmlGenericControl TitleText;
        protected HtmlGenericControl HelpDiv;
        #endregion

        /// <summary>
        /// Created in CreateChildControls if that runs before OnLoad, then replaced with a freshly
        /// loaded instance in OnLoad.
        /// </summary>
        protected Internationalizer m_strings;

        /// <summary>
        /// Returns this element's part of the search command text.
        /// </summary>
        internal abstract string GetSearchCommand();
        internal abstract void Reset();

        #region Events
        internal delegate void DismissedSearchHandler(object sender, EventArgs args);

        internal event DismissedSearchHandler DismissedSearch;
        protected void OnDimissedSearch(EventArgs args)
        {
            if (DismissedSearch != null)
            {
                DismissedSearch(this, args);
            }
        }
        #endregion

        #region Help String Keys
        internal abstract string HelpStringKey
        {
            get;
        }

        internal abstract string TitleStringKey
        {
            get;
        }

        internal abstract string HelpButtonDescriptionKey
        {
            get;
        }

        internal abstract string CloseButtonDescriptionKey
        {
            get;
        }
        #endregion
        internal abstract SearchType Type
        {
            get;
        }

        #region Constructors
        /// <summary>
        /// Keeps the owning form so header building can check AllowCustomization.
        /// </summary>
        internal SearchElement(SearchForm MyForm)
        {
            m_SearchForm = MyForm;
        }

        /// <summary>
        /// Returns true for nine types: record series, permanent, vital, frozen, cutoff,
        /// disposition instruction, disposition eligibility, current location and disposition
        /// authority. The other listed types return false, and any value without a case throws.
        /// </summary>
        public static bool IsRMSearch(SearchType Type)
        {
            switch (Type)
            {
                case SearchType.WebLinkSearch:
                    return false;
                case SearchType.TextSearch:
                    return false;
                case SearchType.NameSearch:
                    return false;
                case SearchType.FieldSearch:
                    return false;
                case SearchType.WithinFolderSearch:
                    return false;
                case SearchType.WithinVolumeSearch:
                    return false;
                case SearchType.StickyNoteSearch:
                    return false;
                case SearchType.CreateDateSearch:
                    return false;
                case SearchType.ModifiedDateSearch:
                    return false;
                case SearchType.ExtensionSearch:
                    return false;
                case SearchType.HasPagesSearch:
                    return false;
                case SearchType.RelationshipSearch:
                    return false;
                case SearchType.TagSearch:
                    return false;
                case SearchType.RecordSeriesSearch:
                    return true;
                case SearchType.PermanentSearch:
                    return true;
                case SearchType.VitalSearch:
                    return true;
                case SearchType.FrozenSearch:
                    return true;
                case SearchType.CutoffSearch:
                    return true;
                case SearchType.DispositionInstructionSearch:
                    return true;
                case SearchType.DispositionEligibilitySearch:
                    return true;
                case SearchType.CurrentLocationSearch:
                    return true;
                case SearchType.DispositionAuthoritySearch:
                    return true;
                case SearchType.IndependentFieldSearch:
                    return false;
                case SearchType.AdvancedSearch:
                    return false;

                default:
                    throw new Exception(@"Invalid search type");
            }
        }
        #endregion
        protected override void CreateChildControls()
        {
            base.CreateChildControls();
            // Loads strings here only when CreateChildControls runs before OnLoad, because the
            // header needs localized class suffixes and button labels.
            if (m_strings == null)
            {
                m_strings = new Internationalizer();
                m_strings.LoadStrings();
            }

            DisplayDiv = new HtmlGenericControl(@"div");
            this.Controls.Add(DisplayDiv);
            {
                HeaderDiv = new HtmlGenericControl(@"div");
                HeaderDiv.Attributes["class"] = "SearchFormElementHeader";
                CriteriaDiv = new HtmlGenericControl(@"div");
                CriteriaDiv.Attributes["class"] = "SearchFormElementCriteria";
                DisplayDiv.Controls.Add(HeaderDiv);
                DisplayDiv.Controls.Add(CriteriaDiv);
                {
                    TitleText = new HtmlGenericControl(@"div");
                    // The upper-cased STR_DIR_ATTRIBUTE string is appended to each header class
                    // name, so styles can differ by that localized value.
                    TitleText.Attributes.Add("class", "SearchHeaderText" + m_strings.GetString("STR_DIR_ATTRIBUTE").ToUpper());
                    HeaderDiv.Controls.Add(TitleText);
                    HtmlGenericControl buttonDiv = new HtmlGenericControl(@"div");
                    buttonDiv.Attributes["class"] = "SearchHeaderButton" + m_strings.GetString("STR_DIR_ATTRIBUTE").ToUpper();
                    HeaderDiv.Controls.Add(buttonDiv);
                    {
                        HtmlAnchor helplink = new HtmlAnchor();
                        helplink.Attributes["class"] = @"WLIcon16 SearchHelpLink" + m_strings.GetString("STR_DIR_ATTRIBUTE").ToUpper();
                        // The help link is wired to the click handler and added to
                        // buttonDiv.
                        helplink.ServerClick += this.HelpLink_ServerClick;
                        helplink.Attributes["role"] = "button";
                        helplink.Attributes["aria-label"] = m_strings.GetString(HelpButtonDescriptionKey);
                        buttonDiv.Controls.Add(helplink);
                        // The close button exists only when the form allows customization. Without
                        // it, DismissedSearch is never raised from this element.
                        if (m_SearchForm.AllowCustomization)
                        {
                            HtmlAnchor closelink = new HtmlAnchor();
                            closelink.Attributes["class"] = @"SearchCloseLink" + m_strings.GetString("STR_DIR_ATTRIBUTE").ToUpper();
                            closelink.ServerClick += this.CloseLink_ServerClick;
                            closelink.Attributes["role"] = "button";
                            closelink.Attributes["aria-label"] = m_strings.GetString(CloseButtonDescriptionKey);
                            buttonDiv.Controls.Add(closelink);
                            {
                                closelink.Controls.Add(new HtmlGenericControl(@"i"));
                            }
                        }
                    }
                    {
                        HelpDiv = new HtmlGenericControl(@"div");
                        HelpDiv.Attributes["class"] = "SearchFormElementHelp";
                        CriteriaDiv.Controls.Add(HelpDiv);
                    }
                }
            }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // Strings are reloaded on every load, before EnsureChildControls, so TitleText exists
            // and is filled from the current strings.
            m_strings = new Internationalizer();
            m_strings.LoadStrings();
            EnsureChildControls();
            // ShowHelp is set only on the first request; on postbacks it comes back from view
            // state, possibly already flipped by HelpLink_ServerClick.
            if (!Page.IsPostBack)
            {
                ShowHelp = false;
            }

            TitleText.InnerText = m_strings.GetString(TitleStringKey);
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // This runs after postback events, so a help click in this request is reflected in the
            // same render.
            HelpDiv.Visible = ShowHelp;
            if (HelpDiv.Visible)
            {
                HelpDiv.InnerText = m_strings.GetString(HelpStringKey);
            }
        }

        internal bool ShowHelp
        {
            get
            {
                // The cast needs a stored bool, which OnLoad provides on the first request; a read
                // before that has no value to unbox.
                return (bool)ViewState["ShowHelp"];
            }
            set
            {
                ViewState["ShowHelp"] = value;
            }
        }

        private void HelpLink_ServerClick(object sender, System.EventArgs e)
        {
            // Each click flips the stored value, so the help text alternates between shown and
            // hidden.
            ShowHelp = !ShowHelp;
        }

        private void CloseLink_ServerClick(object sender, System.EventArgs e)
        {
            // Passes the click's EventArgs on to DismissedSearch subscribers.
            OnDimissedSearch(e);
        }

        #region protected string FormDateQuery(string, string, string)
        /*
         * Function that forms the appropriate
         * search command for date search
         */
        protected string FormDateQuery(string SearchName,
                                    string StartDate, string EndDate)
        {
            // Joins the non-empty bounds with a comma. For example, Created with start A and end B
            // gives Created>="A",Created<="B". With only an end B it gives Created<="B", and two
            // empty dates give an empty string. Both dates must be non-null because Length is read
            // directly.
            string ret = "";

            if ((StartDate.Length > 0) || (EndDate.Length > 0))
            {
                if (StartDate.Length > 0)
                {
                    ret = SearchName + @">=""" + StartDate + @"""";
                    if (EndDate.Length > 0)
                    {
                        ret += @",";
                    }
                }

                if (EndDate.Length > 0)
                {
                    ret += SearchName + @"<=""" + EndDate + @"""";
                }
            }

            return ret;
        }
        #endregion
    }
}
