/*
 * Builds a search criterion for whether documents have pages and, optionally, how much OCR text
 * those pages carry. CreateChildControls lays out three radio buttons in one group, a drop-down of
 * OCR levels, and client script that keeps the drop-down enabled only while the OCR option is
 * chosen. OnLoad then sets the localized labels and, on the first request only, adds the drop-down
 * items. GetSearchCommand turns the checked option into a query fragment, and Reset returns the
 * controls to the no-pages state.
 */
using System;
using System.Text;
using System.Web.UI.WebControls;
using System.Web.UI;
using Util;

namespace WebLinkControls
{
    /// <summary>Search for items with or without pages</summary>
    internal class SearchElementHasPages : SearchElement
    {
        /// <summary>
        /// These controls are created in CreateChildControls and labelled in OnLoad, so they stay
        /// null until child controls exist.
        /// </summary>
        private LiteralControl FindSelectText;
        private RadioButton NoPagesButton;
        private RadioButton HasPagesButton;
        private RadioButton HasTextPagesButton;
        private DropDownList OCRDropDown;
        private LiteralControl HasTextPagesText;

        internal SearchElementHasPages(SearchForm MyForm)
            : base(MyForm)
        {
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            FindSelectText = new LiteralControl();
            HasTextPagesText = new LiteralControl();
            
            NoPagesButton = new RadioButton() { ID = "NoPagesButton" };
            // The shared GroupName makes the three buttons mutually exclusive in the browser, so
            // at most one is posted as checked.
            NoPagesButton.GroupName = "HasPages";
            // This ID replaces the one from the initializer, and the ClientID values used in the
            // script below follow from it.
            NoPagesButton.ID = "NoPages";

            HasPagesButton = new RadioButton() { ID = "HasPagesButton" };
            HasPagesButton.GroupName = "HasPages";
            HasPagesButton.ID = "Pages";

            HasTextPagesButton = new RadioButton() { ID = "HasTextPagesButton" };
            HasTextPagesButton.GroupName = "HasPages";
            HasTextPagesButton.ID = "HasTextPages";

            OCRDropDown = new DropDownList();
            OCRDropDown.ID = "OCRDropDown";

            // The order of the Add calls is the rendered order: the prompt, then one option per
            // line, with the drop-down and its trailing text on the same line as the OCR option.
            CriteriaDiv.Controls.Add(FindSelectText);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(NoPagesButton);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(HasPagesButton);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(HasTextPagesButton);
            CriteriaDiv.Controls.Add(OCRDropDown);
            CriteriaDiv.Controls.Add(HasTextPagesText);
            // The script runs as the page loads and clicks the no-pages button only when no option
            // is checked, so the client keeps the option the server restored; the drop-down is then
            // disabled unless the OCR option is checked.
            CriteriaDiv.Controls.Add(new LiteralControl("<script language=" + "javascript" + ">"
                + "\nif (!document.getElementById(\"" + HasPagesButton.ClientID + "\").checked && !document.getElementById(\"" + HasTextPagesButton.ClientID + "\").checked) document.getElementById(\"" + NoPagesButton.ClientID + "\").click();"
                + "\ndocument.getElementById(\"" + OCRDropDown.ClientID + "\").disabled = !document.getElementById(\"" + HasTextPagesButton.ClientID + "\").checked;</script>"));

            // Each onclick handler keeps the drop-down's disabled state in step with the chosen
            // option after the page has loaded, and only the OCR option enables it.
            NoPagesButton.Attributes["onclick"] = "document.getElementById(\"" + OCRDropDown.ClientID + "\").disabled = true;";
            HasPagesButton.Attributes["onclick"] = "document.getElementById(\"" + OCRDropDown.ClientID + "\").disabled = true;";
            HasTextPagesButton.Attributes["onclick"] = "document.getElementById(\"" + OCRDropDown.ClientID + "\").disabled = false;";
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // build display strings
            FindSelectText.Text = m_strings.GetString("STR_FIND_DOCUMENTS_THAT");
            NoPagesButton.Text = m_strings.GetString("STR_FIND_NO_PAGES"); ;
            HasPagesButton.Text = m_strings.GetString("STR_FIND_HAS_PAGES");
            HasTextPagesButton.Text = m_strings.GetString("STR_SEARCH_PAGES_OCRD1") /*"has ..."*/;
            HasTextPagesText.Text = "&nbsp;" + m_strings.GetString("STR_SEARCH_PAGES_OCRD2") /*"...-OCRd page(s)."*/;
            // fill in the list box
            if (!Page.IsPostBack)
            {
                // The values "ALL", "SOME" and "NONE" are what GetSearchCommand sends as the OCR
                // setting, while the displayed text is localized.
                OCRDropDown.Items.Add(new ListItem(m_strings.GetString("STR_ALL"), "ALL"));
                OCRDropDown.Items.Add(new ListItem(m_strings.GetString("STR_SOME"), "SOME"));
                OCRDropDown.Items.Add(new ListItem(m_strings.GetString("STR_NO"), "NONE"));
            }
        }

        #region Presentation overrides

        internal override string HelpStringKey
        {
            get { return "STR_HAS_PAGES_SEARCH_HELP"; }
        }

        internal override string TitleStringKey
        {
            get { return "STR_HAS_PAGES"; }
        }

        internal override string HelpButtonDescriptionKey
        {
            get{ return "STR_HAS_PAGES_SEARCH_HELP_BUTTON_DESCRIPTION"; }
        }

        internal override string CloseButtonDescriptionKey
        {
            get { return "STR_HAS_PAGES_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
        }

        #endregion

        #region Server-side functions

        internal override SearchType Type
        {
            get
            {
                // Type and StorageKey return the same value, so instance callers and static
                // callers both get the one tag for this kind of search.
                return StorageKey;
            }
        }

        /// <summary>Used to get a tag we can store searches against</summary>
        internal static SearchType StorageKey
        {
            get
            {
                return SearchType.HasPagesSearch;
            }
        }

        internal override string GetSearchCommand()
        {
            // get pages first
            string pages = "{LF:AssociatedPages=";
            // Both has-pages options map to "Y" and only the no-pages button gives "N". If no
            // button is checked, the result is also "Y".
            pages += NoPagesButton.Checked ? "N" : "Y";
            pages += "}";
            // just pages or pages + OCR?
            if (HasTextPagesButton.Checked)
                return (pages + " & {LF:OCR=\"" + OCRDropDown.SelectedValue + "\"}");
            else
                return (pages);
        }

        internal override void Reset()
        {
            // EnsureChildControls creates the buttons first, because Reset may be called before
            // CreateChildControls has run.
            EnsureChildControls();
            NoPagesButton.Checked = true;
            HasPagesButton.Checked = false;
            HasTextPagesButton.Checked = false;
            // Index 0 is the "ALL" item once OnLoad has filled the list.
            OCRDropDown.SelectedIndex = 0;
        }

        #endregion
    }
}
