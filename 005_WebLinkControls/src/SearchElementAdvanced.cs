/*
 * A search form element that takes a free-text query. Its text area's content is returned
 * unchanged as the search command.
 */
using System;
using System.Data;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace WebLinkControls
{
	internal class SearchElementAdvanced : SearchElement
	{
		private LiteralControl AdvancedPhraseText;

		private HtmlTextArea AdvancedBox;

		internal SearchElementAdvanced(SearchForm MyForm) : base(MyForm)
		{
		}

		/// <summary>
		/// The base controls are created first because the label and text area are added into the
		/// base's CriteriaDiv.
		/// </summary>
		protected override void CreateChildControls()
		{
			base.CreateChildControls();
			this.AdvancedPhraseText = new LiteralControl("");
			this.AdvancedBox = new HtmlTextArea();
			this.AdvancedBox.Rows = 5;
			this.AdvancedBox.Cols = 20;
			this.CriteriaDiv.Controls.Add(this.AdvancedPhraseText);
			this.CriteriaDiv.Controls.Add(this.AdvancedBox);
		}

		/// <summary>
		/// EnsureChildControls makes sure the text area exists before it is cleared.
		/// </summary>
		internal override void Reset()
		{
			this.EnsureChildControls();
			this.AdvancedBox.InnerText = string.Empty;
		}

		internal override string GetSearchCommand()
		{
			return this.AdvancedBox.InnerText;
		}

		/// <summary>
		/// The box is cleared only on the first request, so posted text survives postbacks. The
		/// label is rebuilt from the string table on every load.
		/// </summary>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			this.EnsureChildControls();
			if (!this.Page.IsPostBack)
			{
				this.Reset();
			}
			this.AdvancedPhraseText.Text = m_strings.GetString("STR_ENTER_THE_PHRASE") + "<br>";
		}

		internal override string HelpStringKey
		{
			get
			{
				return "STR_TEXT_ADVANCED_SEARCH_HELP";
			}
		}

		internal override string TitleStringKey
		{
			get
			{
				return "STR_ADVANCED_SEARCH";
			}
		}

		internal override string HelpButtonDescriptionKey
		{
			get
			{
				return "STR_ADVANCED_SEARCH_HELP_BUTTON_DESCRIPTION";
			}
		}

		internal override string CloseButtonDescriptionKey
		{
			get
			{
				return "STR_ADVANCED_SEARCH_CLOSE_BUTTON_DESCRIPTION";
			}
		}

		internal override SearchType Type
		{
			get
			{
				return SearchElementAdvanced.StorageKey;
			}
		}

		/// <summary>
		/// Static, so the search type is available without an instance; Type returns this value.
		/// </summary>
		internal static SearchType StorageKey
		{
			get
			{
				return SearchType.AdvancedSearch;
			}
		}

		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);
		}
	}
}
