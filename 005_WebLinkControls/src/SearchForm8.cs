using System;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using WebLinkCommon;
using WLConfigUtility;
using Util;

namespace WebLinkControls
{
    /// <summary>
    /// The search form of the welcome page: a SearchForm with its own Search and Reset buttons.
    /// Search runs the form's search and hands it to the page through NewSearch; the page shows
    /// the results.
    /// </summary>
    [ToolboxData("<{0}:SearchForm8 runat=server></{0}:SearchForm8>")]
    public sealed class SearchForm8 : WebControl, INamingContainer
    {
        private WLConnection m_Connection;
        private SearchForm m_SearchForm;
        private HtmlInputButton m_RunButton;
        private HtmlInputButton m_ResetButton;
        private LiteralControl m_ErrorScript;
        private Internationalizer m_strings;

        public SearchForm8()
            : base(HtmlTextWriterTag.Div)
        {
        }

        #region Event Handling

        public delegate void NewSearchHandler(Obnevio.RepositoryAccess.Search search);

        /// <summary>
        /// Raised with the search that the Search button started. No event is raised when the
        /// form has no criteria or the search could not be created; the form shows why.
        /// </summary>
        public event NewSearchHandler NewSearch;

        #endregion

        /// <summary>
        /// The connection the searches run on.
        /// </summary>
        [Browsable(false)]
        public WLConnection Connection
        {
            get
            {
                return m_Connection;
            }
            set
            {
                m_Connection = value;
                // The form may already exist when the page sets the connection on a postback.
                if (m_SearchForm != null)
                {
                    m_SearchForm.Connection = value;
                }
            }
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            m_SearchForm = new SearchForm();
            m_SearchForm.ID = "SearchForm";
            m_SearchForm.Connection = m_Connection;
            Controls.Add(m_SearchForm);

            HtmlGenericControl ButtonsDiv = new HtmlGenericControl("div");
            ButtonsDiv.Attributes["class"] = "SearchFormButtonsDiv";

            m_RunButton = new HtmlInputButton();
            m_RunButton.ID = "RunButton";
            m_RunButton.Attributes["class"] = "SearchFormRunButton";
            m_RunButton.ServerClick += new EventHandler(RunButton_ServerClick);
            ButtonsDiv.Controls.Add(m_RunButton);

            m_ResetButton = new HtmlInputButton();
            m_ResetButton.ID = "ResetButton";
            m_ResetButton.Attributes["class"] = "SearchFormResetButton";
            m_ResetButton.ServerClick += new EventHandler(ResetButton_ServerClick);
            ButtonsDiv.Controls.Add(m_ResetButton);

            Controls.Add(ButtonsDiv);

            m_ErrorScript = new LiteralControl();
            Controls.Add(m_ErrorScript);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            m_strings = new Internationalizer();
            m_strings.LoadStrings();

            EnsureChildControls();
            m_RunButton.Value = m_strings.GetString("STR_SEARCH");
            m_ResetButton.Value = m_strings.GetString("STR_RESET");

            // Enter in a criterion of the form (SearchForm's key handler) runs the search as the Search button does.
            Page.ClientScript.RegisterClientScriptBlock(typeof(SearchForm8), "OnExecuteSearch",
                "function OnExecuteSearch() { document.getElementById(\"" + m_RunButton.ClientID + "\").click(); }", true);
        }

        private void RunButton_ServerClick(object sender, EventArgs e)
        {
            if (!m_SearchForm.AllowSearchToRun)
            {
                m_ErrorScript.Text = "<script>alert('" + m_SearchForm.AllowSearchErrMsg.JSEscape() + "');</script>";
                return;
            }

            Obnevio.RepositoryAccess.Search search = m_SearchForm.Run();
            if (search != null && NewSearch != null)
            {
                NewSearch(search);
            }
        }

        private void ResetButton_ServerClick(object sender, EventArgs e)
        {
            m_SearchForm.Reset();
        }
    }
}
