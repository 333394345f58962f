/*
 * Builds the electronic-documents panel and turns its settings into a search expression. Radio
 * buttons choose non-electronic or electronic documents, and a check box with a text box takes a
 * comma-separated list of extensions. A client function, EnableEDocInputs, runs when the page
 * loads and on each click; it disables both extension inputs while the non-electronic button is
 * selected and enables the text box only while the check box is checked. GetSearchCommand reads
 * the same controls on the server, and Reset restores the non-electronic default.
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
    #region ExtensionSearchElement

    internal class SearchElementExtension : SearchElement
    {
        private RadioButton NonElectronicButton;
        private RadioButton ElectronicButton;
        private CheckBox ExtensionBox;
        private TextBox ExtensionTB;

        internal SearchElementExtension(SearchForm MyForm) :
            base(MyForm)
        { }

        protected override void CreateChildControls()
        { 
            base.CreateChildControls();
            // Fixed IDs give the controls stable ClientID values, which the emitted script uses to
            // find them.
            NonElectronicButton = new RadioButton() { ID = "NonElectronicButton" };
            NonElectronicButton.GroupName = "EDocRadio";
            NonElectronicButton.ID = "NonElectronicButton";

            ElectronicButton = new RadioButton() { ID = "ElectronicButton" };
            ElectronicButton.GroupName = "EDocRadio";
            ElectronicButton.ID = "ElectronicButton";

            ExtensionBox = new CheckBox();
            ExtensionBox.ID = "ExtensionBox";

            ExtensionTB = new TextBox();
            ExtensionTB.ID = "ExtensionTB";
            ExtensionTB.Attributes["onkeypress"] = SearchForm.KeyPressHandler;
            CriteriaDiv.Controls.Add(this.NonElectronicButton);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(this.ElectronicButton);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(this.ExtensionBox);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(this.ExtensionTB);

            // The script defines EnableEDocInputs and calls it once right away, after the inputs
            // above it are in the page, so their disabled states match the posted selections as
            // soon as the page renders.
            CriteriaDiv.Controls.Add(new LiteralControl("<script language=javascript>\n" +
                                                "function EnableEDocInputs()\n" +
                                                "{\n" +
                                                "\tif(document.getElementById(\"" + NonElectronicButton.ClientID + "\").checked)\n" +
                                                "\t{\n" +
                                                "\t\tdocument.getElementById(\"" + ExtensionBox.ClientID + "\").disabled = true;\n" +
                                                "\t\tdocument.getElementById(\"" + ExtensionTB.ClientID + "\").disabled = true;\n" +
                                                "\t}\n" +
                                                "\telse\n" +
                                                "\t{\n" +
                                                "\t\tdocument.getElementById(\"" + ExtensionBox.ClientID + "\").disabled = false;\n" +
                                                "\t\tdocument.getElementById(\"" + ExtensionTB.ClientID + "\").disabled = !document.getElementById(\"" + ExtensionBox.ClientID + "\").checked;\n" +
                                                "\t}\n" +
                                                "}\n" + 
                                                "\nEnableEDocInputs();\n" +
                                                "</script>"));

            // All three controls rerun the same function on click, so any change of selection
            // immediately updates which extension inputs are usable.
            NonElectronicButton.Attributes["onclick"] = "EnableEDocInputs();";
            ElectronicButton.Attributes["onclick"] = "EnableEDocInputs();";
            ExtensionBox.Attributes["onclick"] = "EnableEDocInputs();";
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            NonElectronicButton.Text = m_strings.GetString("STR_FIND_NON_EDOCS");
            ElectronicButton.Text = m_strings.GetString("STR_FIND_EDOCS");
            ExtensionBox.Text = m_strings.GetString("STR_SEARCH_FOR_EXTENSIONS");

            if(!this.Page.IsPostBack)
            {
                _ = this.m_SearchForm.Connection;
            }
        }

        #region GetSearchCommand
        // takes the form output and creates a search options query
        internal override string GetSearchCommand()
        {
            // The non-electronic choice ignores the extension inputs and returns a fixed
            // expression that combines the Name=*, Type=DB term with the Ext=* term through the -
            // operator.
            if(NonElectronicButton.Checked)
                return "({LF:Name=*," +
                        "Type=DB} - " +
                        "{LF:Ext=*})";

            string Logical = " | ";    // No operator precedence, so do not need to insert parens, just nest them

            // This path is reached whenever the non-electronic button is unchecked, whether or not
            // the electronic button is checked.
            string InternalSearch = "(";
            // The flag stays false when the check box is unchecked or the text is empty or only
            // commas. In that case the plain Ext=* term is returned.
            bool ExtensionBoxChecked = false;   // current way to guarantee return all electronic docs

            // The extension text is used only when the ExtensionBox checkbox is checked. Empty pieces are
            // dropped, so "pdf,,tif" yields two terms, but spaces around a piece are kept.
            string[] Extensions = ExtensionBox.Checked ? ExtensionTB.Text.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries) : new string[0];
            foreach(string Extension in Extensions)
            {
                // Each piece becomes a quoted ext term with embedded quotes doubled, followed by
                // the separator. For example, "pdf,tif" builds ({LF:ext="pdf"} | {LF:ext="tif"} |
                // and trimming the last separator gives ({LF:ext="pdf"} | {LF:ext="tif"}).
                InternalSearch += "{LF:ext=\"" + Extension.Replace("\"", "\"\"") + "\"}" + Logical;
                ExtensionBoxChecked = true;
            }

            // no extensions, 
            if(!ExtensionBoxChecked)
                return "{LF:Ext=*}";
            else
                return InternalSearch.Substring(0, InternalSearch.Length - Logical.Length) + ")";
        }

        #endregion

        internal override void Reset()
        {
            // The radio buttons and check box are assigned only in CreateChildControls, so this
            // call must run before their states are set.
            this.EnsureChildControls();
            // Reset leaves the extension text as it is; the text takes effect again only if the
            // extension checkbox is checked.
            NonElectronicButton.Checked = true;
            ElectronicButton.Checked = false;
            ExtensionBox.Checked = false;
        }

        #region Properties

        internal override string HelpStringKey
        {
            get { return "STR_EXTENSION_SEARCH_HELP"; }
        }

        internal override string TitleStringKey
        {
            get { return "STR_ELECTRONIC_DOCUMENTS"; }
        }

        internal override string HelpButtonDescriptionKey
        {
            get { return "STR_ELECTRONIC_DOCUMENTS_SEARCH_HELP_BUTTON_DESCRIPTION"; }
        }

        internal override string CloseButtonDescriptionKey
        {
            get { return "STR_ELECTRONIC_DOCUMENTS_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
        }

        internal override SearchType Type
        {
            get { return StorageKey; }
        }

        /// <summary>
        /// Returns ExtensionSearch, and Type reports this same value for instances.
        /// </summary>
        internal static SearchType StorageKey
        {
            get { return SearchType.ExtensionSearch; }
        }

        #endregion

    }
    #endregion

}
