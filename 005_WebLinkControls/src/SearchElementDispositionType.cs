/*
 * Offers three check boxes for retention types (event, time, and time plus event) and turns the
 * unchecked ones into exclusion conditions. GetSearchCommand returns a match-any term when all
 * three are checked. Otherwise it joins one not-equal condition for each unchecked box.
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
    #region DispositionTypeSearchElement

    internal class SearchElementDispositionType : SearchElement
    {
        private CheckBox EventBox;
        private CheckBox TimeBox;
        private CheckBox TimeEventBox;

        internal SearchElementDispositionType(SearchForm MyForm) :
            base(MyForm)
        { }

        protected override void CreateChildControls()
        { 
            base.CreateChildControls();

            EventBox = new CheckBox();
            TimeBox = new CheckBox();
            TimeEventBox = new CheckBox();

            CriteriaDiv.Controls.Add(EventBox);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(TimeBox);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(TimeEventBox);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            EventBox.Text = m_strings.GetString("STR_EVENT");
            TimeBox.Text = m_strings.GetString("STR_TIME");
            TimeEventBox.Text = m_strings.GetString("STR_TIME_EVENT");
        }

        #region GetSearchCommand
        // takes the form output and creates a search options query
        internal override string GetSearchCommand()
        {           
            string Logical = ",";
            string Search = "{LFRM:";

            // With all three checked nothing is excluded, so a single RetentionType=* term is
            // returned.
            if(TimeBox.Checked && EventBox.Checked && TimeEventBox.Checked)
                return Search + "RetentionType=*}";
            
            // Each unchecked box adds a not-equal condition followed by a comma. For example, with
            // only Time checked the string becomes {LFRM:RetentionType<>E,RetentionType<>TE, and
            // with none checked it holds all three exclusions.
            if(!TimeBox.Checked)
                Search = Search + "RetentionType<>T" + Logical;
            
            if(!EventBox.Checked)
                Search = Search + "RetentionType<>E" + Logical;
            
            if(!TimeEventBox.Checked)
                Search = Search + "RetentionType<>TE" + Logical;

            // At least one exclusion is always present here, because the all-checked case returned
            // earlier. Cutting the final comma is therefore safe: the Time-only example ends as
            // {LFRM:RetentionType<>E,RetentionType<>TE}.
            return Search.Substring(0, Search.Length - Logical.Length) + "}";
        }

        #endregion

        internal override void Reset()
        {
            // The boxes exist only after CreateChildControls. Clearing all three makes the next
            // query exclude every retention type.
            this.EnsureChildControls();
            TimeBox.Checked = false;
            EventBox.Checked = false;
            TimeEventBox.Checked = false;
        }

        #region Properties

        internal override string HelpStringKey
        {
            get { return "STR_DISPOSITION_TYPE_SEARCH_HELP"; }
        }

        internal override string TitleStringKey
        {
            get { return "STR_DISPOSITION_TYPE"; }
        }

        internal override string HelpButtonDescriptionKey
        {
            get { return "STR_DISPOSITION_TYPE_SEARCH_HELP_BUTTON_DESCRIPTION"; }
        }

        internal override string CloseButtonDescriptionKey
        {
            get { return "STR_DISPOSITION_TYPE_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
        }

        internal override SearchType Type
        {
            get { return StorageKey; }
        }

        internal static SearchType StorageKey
        {
            // Returns DispositionInstructionSearch, and Type reports this same value.
            get { return SearchType.DispositionInstructionSearch; }
        }

        #endregion

    }
    #endregion
}
