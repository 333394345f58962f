/*
 * Collects a modification-date range from two date inputs and turns it into a query term through
 * the base FormDateQuery. The end input receives the start input when it is created, the labels
 * are set on each load, and Reset clears both inputs.
 */
using System;
using System.Text;
using System.Web.UI.WebControls;
using System.Web.UI;

namespace WebLinkControls
{
    /// <summary>Search by document modification date cirterion; between two dates</summary>
    internal class SearchElementModifyDate : SearchElement
    {
        private LiteralControl DateText;
        private DateInput StartDate;
        private DateInput EndDate;

        internal SearchElementModifyDate(SearchForm MyForm)
            : base(MyForm)
        {
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            DateText = new LiteralControl();
            StartDate = new DateInput();
            // EndDate is given StartDate through its constructor, which links the two inputs.
            EndDate = new DateInput(StartDate);

            CriteriaDiv.Controls.Add(DateText);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(StartDate);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(EndDate);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            DateText.Text = m_strings.GetString("STR_FIND_MODIFY_BETWEEN");
            // Three trailing spaces separate each label from its input.
            StartDate.Label = m_strings.GetString("STR_FROM") + "   ";
            EndDate.Label = m_strings.GetString("STR_TO") + "   ";
        }

        #region Presentation overrides

        internal override string HelpStringKey
        {
            get { return "STR_MODIFY_DATE_SEARCH_HELP"; }
        }
        
        internal override string TitleStringKey
        {
            get{ return "STR_MODIFICATION_DATE"; }
        }

        internal override string HelpButtonDescriptionKey
        {
            get { return "STR_MODIFICATION_DATE_SEARCH_HELP_BUTTON_DESCRIPTION"; }
        }

        internal override string CloseButtonDescriptionKey
        {
            get { return "STR_MODIFICATION_DATE_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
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
                return SearchType.ModifiedDateSearch;
            }
        }

        internal override string GetSearchCommand()
        {
            // An empty result from FormDateQuery leaves out the criterion entirely; any other
            // result is wrapped as {LF:...}.
            string create = FormDateQuery("Modified", StartDate.Value, EndDate.Value);
            return (create.Length > 0) ? ("{LF:" + create + "}") : "";
        }

        internal override void Reset()
        {
            // EnsureChildControls makes sure both inputs exist before they are reset.
            EnsureChildControls();
            StartDate.Reset();
            EndDate.Reset();
        }

        #endregion
    }
}
