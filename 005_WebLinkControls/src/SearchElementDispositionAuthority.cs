/*
 * Provides a search panel with a single text box for a disposition authority and converts the
 * box's contents into a quoted match term. CreateChildControls makes the controls, OnLoad fills in
 * the prompt text, and GetSearchCommand and Reset both work on the same AuthorityBox.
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
    #region DispositionAuthoritySearchElement

    internal class SearchElementDispositionAuthority : SearchElement
    {     
        private LiteralControl AuthorityText;
        private HtmlInputText AuthorityBox;

        internal SearchElementDispositionAuthority(SearchForm MyForm) :
            base(MyForm)
        { }

        protected override void CreateChildControls()
        { 
            base.CreateChildControls();

            AuthorityText = new LiteralControl();
            AuthorityBox = new HtmlInputText();

            // Attaches the form-wide SearchForm.KeyPressHandler script to key presses in this box.
            AuthorityBox.Attributes.Add("onkeypress", SearchForm.KeyPressHandler);

            CriteriaDiv.Controls.Add(AuthorityText);
            CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
            CriteriaDiv.Controls.Add(AuthorityBox);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            AuthorityText.Text = m_strings.GetString("STR_SEARCH_FOR_AUTHORITY");
        }

        #region GetSearchCommand

        // takes the form output and creates a search options query
        internal override string GetSearchCommand()
        {
            
            // Embedded double quotes are doubled so the value stays inside one quoted term. For
            // example, typing A"B yields {LFRM:DispositionAuthority="A""B"}. An empty box returns
            // an empty command.
            if(AuthorityBox.Value.Length > 0)
                return "{LFRM:DispositionAuthority=\"" + AuthorityBox.Value.Replace("\"", "\"\"") + "\"}";
            else
                return "";
        }

        #endregion

        internal override void Reset()
        {
            // AuthorityBox exists only after CreateChildControls, so this call must run before the
            // box is cleared.
            this.EnsureChildControls();
            AuthorityBox.Value = "";
        }

        #region Properties

        internal override string HelpStringKey
        {
            get { return "STR_DISPOSITION_AUTHORITY_SEARCH_HELP"; }
        }

        internal override string TitleStringKey
        {
            get { return "STR_DISPOSITION_AUTHORITY"; }
        }

        internal override string HelpButtonDescriptionKey
        {
            get { return "STR_DISPOSITION_AUTHORITY_SEARCH_HELP_BUTTON_DESCRIPTION"; }
        }

        internal override string CloseButtonDescriptionKey
        {
            get { return "STR_DISPOSITION_AUTHORITY_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
        }

        internal override SearchType Type
        {
            get { return StorageKey; }
        }

        internal static SearchType StorageKey
        {
            get { return SearchType.DispositionAuthoritySearch; }
        }

        #endregion
    }
    #endregion
}
