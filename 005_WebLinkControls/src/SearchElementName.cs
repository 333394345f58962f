/*
 * Builds a name search with wildcards that can be limited to documents, folders or shortcuts. The
 * controls are created in CreateChildControls and labelled in OnLoad. GetSearchCommand reads them,
 * and Reset sets an empty name with all three types checked.
 */
using System;
using System.Text;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Web.UI;
using Util;

namespace WebLinkControls
{
    /// <summary>Search for items by name with wildcards</summary>
    internal class SearchElementName : SearchElement
    {
        private LiteralControl NameBoxText;
        private HtmlInputText NameBox;
        private CheckBox DocumentBox;
        private CheckBox FolderBox;
        private CheckBox ShortcutBox;

        internal SearchElementName(SearchForm MyForm)
            : base(MyForm)
        {
        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();

            NameBoxText = new LiteralControl();
            NameBox = new HtmlInputText();
            // The name box uses the form's shared key-press handler.
            NameBox.Attributes.Add("onkeypress", SearchForm.KeyPressHandler);
            DocumentBox = new CheckBox();
            FolderBox = new CheckBox();
            ShortcutBox = new CheckBox();

            CriteriaDiv.Controls.Add(NameBoxText);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(NameBox);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(DocumentBox);
            CriteriaDiv.Controls.Add(FolderBox);
            CriteriaDiv.Controls.Add(ShortcutBox);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            NameBoxText.Text = m_strings.GetString("STR_ENTER_NAME_SEARCH_FOR");
            DocumentBox.Text = m_strings.GetString("STR_DOCUMENT");
            FolderBox.Text = m_strings.GetString("STR_FOLDER");
            ShortcutBox.Text = m_strings.GetString("STR_SHORTCUT");
        }

        #region Presentation overrides

        internal override string HelpStringKey
        {
            get { return "STR_NAME_SEARCH_HELP"; }
        }

        internal override string TitleStringKey
        {
            get{ return "STR_DOCUMENT_FOLDERNAME"; }
        }

        internal override string HelpButtonDescriptionKey
        {
            get { return "STR_DOCUMENT_FOLDERNAME_SEARCH_HELP_BUTTON_DESCRIPTION"; }
        }

        internal override string CloseButtonDescriptionKey
        {
            get { return "STR_DOCUMENT_FOLDERNAME_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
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
                return SearchType.NameSearch;
            }
        }

        internal override string GetSearchCommand()
        {
            // A term is produced when a name is entered, or when some but not all types are
            // checked. With no name and either all or none of the types checked, the result is
            // empty.
            string type = "";
            // form list of types of objects; but don't bother if all are checked or all are unchecked
            if (NameBox.Value.Length > 0 || ((FolderBox.Checked || DocumentBox.Checked || ShortcutBox.Checked)
                && (!FolderBox.Checked || !DocumentBox.Checked || !ShortcutBox.Checked)))
            {
                // build type string
                string nameString = "*";
                // Without a name the pattern is "*", so a type-only filter matches every name.
                if (NameBox.Value.Length > 0)
                    nameString = NameBox.Value.Replace("\"", "\"\"");
                // For example, the name Report with only Document and Folder checked gives
                // {LF:Name="Report",type="DF"}; a name with no boxes checked gives an empty type
                // string.
                type = "{LF:Name=\"" + nameString + "\"" + ",type=\"";
                if (DocumentBox.Checked)
                    type += "D";
                if (FolderBox.Checked)
                    type += "F";
                if (ShortcutBox.Checked)
                    type += "S";
                type += "\"}";
            }
            return type;
        }

        internal override void Reset()
        {
            EnsureChildControls();
            NameBox.Value = "";
            // Checking all three types restores the state in which, with an empty name,
            // GetSearchCommand adds no term.
            DocumentBox.Checked = true;
            FolderBox.Checked = true;
            ShortcutBox.Checked = true;
        }

        #endregion
    }
}
