/*
 * Builds the disposition eligibility panel, which has a drop-down of disposition actions and a
 * from/to date range, and combines both into one search term. The action items are added only on
 * the first request, so on postbacks the drop-down keeps them through view state. GetSearchCommand
 * always emits the action condition and adds the date condition only when FormDateQuery produces
 * one.
 */
using System;
using System.Web;
using System.Data;
using Obnevio.RepositoryAccess;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Resources;

namespace WebLinkControls
{
    #region DispositionEligibilityDateSearchElement

    internal class SearchElementDispositionEligibility : SearchElement
    {
        private LiteralControl ActionLabel;
        private HtmlSelect ActionSelect;

        private LiteralControl RangeLabel;
        private DateInput StartDate;
        private DateInput EndDate;

        internal SearchElementDispositionEligibility(SearchForm MyForm) :
            base(MyForm)
        { }

        protected override void CreateChildControls()
        { 
            base.CreateChildControls();

            ActionLabel = new LiteralControl();
            ActionSelect = new HtmlSelect();

            RangeLabel = new LiteralControl();
            StartDate = new DateInput();
            // EndDate is constructed with a reference to StartDate, which pairs the two date
            // inputs.
            EndDate = new DateInput(StartDate);
            
            CriteriaDiv.Controls.Add(ActionLabel);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(ActionSelect);

            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(RangeLabel);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(StartDate);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(EndDate);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            ActionLabel.Text = m_strings.GetString("STR_DISPOSITION_ACTION");
            RangeLabel.Text = m_strings.GetString("STR_DATE_RANGE");
            // The trailing spaces pad both labels so the From and To inputs line up.
            StartDate.Label = m_strings.GetString("STR_FROM") + "   "; // hack to get widths to line up nice
            EndDate.Label = m_strings.GetString("STR_TO") + "   "; // hack to get widths to line up nice

            if(!this.Page.IsPostBack)
            {
                // Item values are U, A, D and T. The first item, U, is the one Reset selects.
                ActionSelect.Items.Add(new System.Web.UI.WebControls.ListItem(m_strings.GetString("STR_ALL"), "U"));
                ActionSelect.Items.Add(new System.Web.UI.WebControls.ListItem(m_strings.GetString("STR_ACCESSION"), "A"));
                ActionSelect.Items.Add(new System.Web.UI.WebControls.ListItem(m_strings.GetString("STR_DESTROY"), "D"));
                ActionSelect.Items.Add(new System.Web.UI.WebControls.ListItem(m_strings.GetString("STR_TRANSFER"), "T"));
            }
        }

        #region GetSearchCommand
        // takes the form output and creates a search options query
        internal override string GetSearchCommand()
        {
            // The selected value goes in unquoted. For example, choosing the destroy item starts
            // the term with {LFRM:DispEligibilityAction=D.
            string Search = "{LFRM:DispEligibilityAction=" + ActionSelect.Value;
            // FormDateQuery builds the ELIGIBILITYDATE condition from both date values. An empty
            // result means no date condition is added.
            string DateQuery = this.FormDateQuery("ELIGIBILITYDATE", StartDate.Value, EndDate.Value);

            // With a date condition X the command becomes {LFRM:DispEligibilityAction=D,X};
            // without one it is {LFRM:DispEligibilityAction=D}.
            if(DateQuery.Length > 0)
                Search += "," + DateQuery;

            return Search + "}";
        }

        #endregion

        internal override void Reset()
        {
            this.EnsureChildControls();
      
            // Index 0 is the U item, so after a reset the action condition is
            // DispEligibilityAction=U.
            ActionSelect.SelectedIndex = 0;

            StartDate.Reset();
            EndDate.Reset();
        }

        #region Properties

        internal override string HelpStringKey
        {
            get { return "STR_DISPOSITION_ELIGIBILITY_SEARCH_HELP"; }
        }

        internal override string TitleStringKey
        {
            get { return "STR_DISPOSITION_ELIGIBILITY"; }
        }

        internal override string HelpButtonDescriptionKey
        {
            get { return "STR_DISPOSITION_ELIGIBILITY_SEARCH_HELP_BUTTON_DESCRIPTION"; }
        }

        internal override string CloseButtonDescriptionKey
        {
            get { return "STR_DISPOSITION_ELIGIBILITY_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
        }

        internal override SearchType Type
        {
            get { return StorageKey; }
        }

        internal static SearchType StorageKey
        {
            get { return SearchType.DispositionEligibilitySearch; }
        }

        #endregion

    }
    #endregion
}
