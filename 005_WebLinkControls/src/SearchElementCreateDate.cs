/*
 * Search panel for a creation-date range. Two date inputs sit under a localized caption in the
 * base class's criteria area, and the second input is built with a reference to the first. Its
 * command passes the two values through the base FormDateQuery for the Created field and wraps the
 * result in {LF:...}. The command is empty when neither date is set.
 */
using Obnevio.RepositoryAccess;
using System;
using System.Text;
using System.Web.UI;

namespace WebLinkControls
{
    /*
     * Class for search by create date search input
     */
    internal class SearchElementCreateDate : SearchElement
    {
        #region Controls
        private LiteralControl DateText;

        private DateInput StartDate;
        private DateInput EndDate;
        #endregion

        #region Constructor
        internal SearchElementCreateDate(SearchForm MyForm)
            : base(MyForm)
        {
        }
        #endregion

        #region Overrides and Helpers
        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            DateText = new LiteralControl();

            StartDate = new DateInput();
            // EndDate is built with StartDate; the two inputs are added in that order, each after
            // a line break.
            EndDate = new DateInput(StartDate);

            CriteriaDiv.Controls.Add(DateText);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(StartDate);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(EndDate);
        }

        protected override void OnLoad(EventArgs e)
        {
            // base.OnLoad loads m_strings and ensures the child controls exist, so the caption and
            // labels can be set here.
            base.OnLoad(e);
            DateText.Text = m_strings.GetString("STR_FIND_CREATE_BETWEEN");
            StartDate.Label = m_strings.GetString("STR_FROM") + @"   ";
            EndDate.Label = m_strings.GetString("STR_TO") + @"   ";
        }

        internal override string HelpStringKey
        {
            get
            {
                return "STR_CREATE_DATE_SEARCH_HELP";
            }
        }

        internal override string TitleStringKey
        {
            get
            {
                return "STR_CREATION_DATE_TITLE";
            }
        }

        internal override string HelpButtonDescriptionKey
        {
            get
            {
                return "STR_CREATION_DATE_SEARCH_HELP_BUTTON_DESCRIPTION";
            }
        }

        internal override string CloseButtonDescriptionKey
        {
            get
            {
                return "STR_CREATION_DATE_SEARCH_CLOSE_BUTTON_DESCRIPTION";
            }
        }

        internal override SearchType Type
        {
            get
            {
                return StorageKey;
            }
        }

        /// <summary>
        /// Static so the type is available without an instance; Type returns this same value.
        /// </summary>
        internal static SearchType StorageKey
        {
            get { return SearchType.CreateDateSearch; }
        }

        internal override string GetSearchCommand()
        {
            // Relies on FormDateQuery returning an empty string when both dates are blank.
            string command = FormDateQuery("Created", StartDate.Value, EndDate.Value);
            if (command.Length > 0)
            {
                // For example, start A and end B give {LF:Created>="A",Created<="B"}.
                return @"{LF:" + command + @"}";
            }
            else
            {
                return "";
            }
        }

        internal override void Reset()
        {
            // Reset may be called before child creation, so the inputs are built first to avoid
            // null references.
            EnsureChildControls();
            StartDate.Reset();
            EndDate.Reset();
        }
        #endregion
    }
}
