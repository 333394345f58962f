/*
 * Builds the cutoff criteria panel of a search form and turns the chosen option into a search
 * query. The panel has two radio buttons, already cut off and due for cutoff, plus a date input.
 * CreateChildControls builds the controls and the client script that enables the date input only
 * while the due-for-cutoff button is selected. OnLoad then sets the localized texts,
 * GetSearchCommand reads the posted state, and Reset restores the already-cut-off default.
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
    internal class SearchElementCutoff : SearchElement
    {
        private RadioButton AlreadyCutoffButton;
        private RadioButton DueForCutoffButton;
        private DateInput DueDate;

        internal SearchElementCutoff(SearchForm MyForm) :
            base(MyForm)
        { }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            AlreadyCutoffButton = new RadioButton();
            // Both buttons share the group name CutoffRadio, so the browser lets only one of them
            // be checked at a time.
            AlreadyCutoffButton.GroupName = "CutoffRadio";
            AlreadyCutoffButton.ID = "AlreadyCutoffButton";

            DueForCutoffButton = new RadioButton();
            DueForCutoffButton.GroupName = "CutoffRadio";
            DueForCutoffButton.ID = "DueForCutoffButton";
           
            DueDate = new DateInput();
            
            CriteriaDiv.Controls.Add(AlreadyCutoffButton);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(DueForCutoffButton);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(DueDate);

            // JS w/ client ids not yet set until CreateChildControls has been called
            CriteriaDiv.Controls.Add(new LiteralControl("<script language=javascript>\n" +
                                                "if (document.getElementById(\"" + AlreadyCutoffButton.ClientID + "\").checked) document.getElementById(\"" + AlreadyCutoffButton.ClientID + "\").click();\n" +
                                                "else document.getElementById(\"" + DueForCutoffButton.ClientID + "\").click();\n" +
                                                "</script>"));

            // Each button's onclick sets the disabled state of the date box and calendar link. The
            // inline script above clicks the checked button when the page loads, or the
            // due-for-cutoff button when the first is unchecked, so this handler runs and sets the
            // initial state.
            AlreadyCutoffButton.Attributes["onclick"] = "document.getElementById(\"" + DueDate.DateBox.ClientID + "\").disabled = this.checked; " +
                                                        "document.getElementById(\"" + DueDate.CalendarLink.ClientID + "\").disabled = this.checked;";

            // Opposite sense to the handler above: checking this button enables the date box and
            // calendar link.
            DueForCutoffButton.Attributes["onclick"] = "document.getElementById(\"" + DueDate.DateBox.ClientID + "\").disabled = !this.checked; " +
                                                       "document.getElementById(\"" + DueDate.CalendarLink.ClientID + "\").disabled = !this.checked;";
        }

        protected override void OnLoad(EventArgs e)
        {
            // set cutoff shit
            base.OnLoad(e);
            // Texts are assigned on every request, including postbacks, so they always follow the
            // current string resources.
            AlreadyCutoffButton.Text = m_strings.GetString("STR_ALREADY_CUTOFF");
            DueForCutoffButton.Text = m_strings.GetString("STR_DUE_FOR_CUTOFF");
            DueDate.Label = m_strings.GetString("STR_DATE");
            
        }

        #region GetSearchCommand
        // takes the form output and creates a search options query
        internal override string GetSearchCommand()
        {          
            // The already-cut-off choice takes precedence over any entered date and matches any
            // ActualCutoffDate value.
            if(AlreadyCutoffButton.Checked)
                return "{LFRM:ActualCutoffDate=*}";

            // Otherwise a non-empty date gives an EligibleForCutoff on-or-before term, with the
            // date text placed between the quotes unchanged. An empty date returns an empty
            // command.
            if(DueDate.Value.Length > 0)
                return "{LFRM:EligibleForCutoff<=\"" + DueDate.Value + "\"}";
            else
                return "";
        }

        #endregion

        internal override void Reset()
        {
            // The button and date fields are assigned only in CreateChildControls, so this call
            // must come first or the lines below would dereference null.
            this.EnsureChildControls();
            // Reset selects the already-cut-off option, and the startup script keeps that
            // choice on the client.
            AlreadyCutoffButton.Checked = true;
            DueForCutoffButton.Checked = false;
            DueDate.Reset();
        }

        #region Properties

        internal override string HelpStringKey
        {
            get { return "STR_CUTOFF_SEARCH_HELP"; }
        }

        internal override string TitleStringKey
        {
            get { return "STR_CUTOFF"; }
        }

        internal override string HelpButtonDescriptionKey
        {
            get { return "STR_CUTOFF_SEARCH_HELP_BUTTON_DESCRIPTION"; }
        }

        internal override string CloseButtonDescriptionKey
        {
            get { return "STR_CUTOFF_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
        }

        internal override SearchType Type
        {
            get { return StorageKey; }
        }

        /// <summary>
        /// Type returns this same static value, so an instance and the class report one SearchType.
        /// </summary>
        internal static SearchType StorageKey
        {
            get { return SearchType.CutoffSearch; }
        }

        #endregion

    }
}
