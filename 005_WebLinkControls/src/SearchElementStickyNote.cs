using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Text;

using WLConfigUtility;

namespace WebLinkControls
{
	/// <summary>
	/// Represents a search element for the "StickyNote" search type.
	/// </summary>
	internal class SearchElementStickyNote : SearchElement
	{
		#region Controls on this search element

		private LiteralControl StickyBoxText;
		private HtmlInputText StickyBox;

		#endregion

		/// <summary>
		/// Main constructor.
		/// </summary>
		/// <param name="MyForm">The parent SearchForm object.</param>
		internal SearchElementStickyNote(SearchForm MyForm) : base(MyForm) {}

		/// <summary>
		/// Initializes child controls.
		/// </summary>
		protected override void CreateChildControls()
		{
			base.CreateChildControls();
			
			StickyBoxText = new LiteralControl();
			StickyBox = new HtmlInputText();
			StickyBox.Attributes.Add("onkeypress", SearchForm.KeyPressHandler);

			CriteriaDiv.Controls.Add(StickyBoxText);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(StickyBox);
		}

		/// <summary>
		/// Sets text to localized strings.
		/// </summary>
		/// <param name="e">Contains event data.</param>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);

			StickyBoxText.Text = m_strings.GetString("STR_ENTER_STICKY_TEXT");
		}

		internal override string HelpStringKey
		{
			get
			{
				return "STR_STICKY_NOTE_SEARCH_HELP";
			}
		}
		internal override string TitleStringKey
		{
			get
			{
				return "STR_STICKY_NOTE";
			}
		}

        internal override string HelpButtonDescriptionKey
        {
            get { return "STR_STICKY_NOTE_SEARCH_HELP_BUTTON_DESCRIPTION"; }
        }

        internal override string CloseButtonDescriptionKey
        {
            get { return "STR_STICKY_NOTE_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
        }

        internal override SearchType Type
        {
            get { return StorageKey; }
        }

		/// <summary>
		/// Returns the enumerated storage key for this type of search element.
		/// </summary>
		internal static SearchType StorageKey
		{
			get
			{
				return SearchType.StickyNoteSearch;
			}
		}

		/// <summary>
		/// Gets the search command string for the selections made in this SearchElement.
		/// </summary>
		internal override string GetSearchCommand()
		{
			// An empty box contributes nothing to the combined query.
			if(StickyBox.Value.Length > 0)
			{
				// Double quotes are swapped for single quotes rather than doubled, so the typed
				// text never closes the quoted literal; "~=" is the operator sent for the match.
				return "{LF:Sticky~=\"" + StickyBox.Value.Replace("\"", "'") + "\"}";
			}
            return "";
		}

		/// <summary>
		/// Resets the selections made in this search element.
		/// </summary>
		internal override void Reset()
		{
			this.EnsureChildControls();
			// EnsureChildControls above guarantees StickyBox exists before it is cleared.
			StickyBox.Value = "";
		}
	}
}
