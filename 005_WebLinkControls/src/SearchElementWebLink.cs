/*
 * Provides a single free-text box whose text SearchPhraseProcessor turns into a search command,
 * using m_strings, the page and the AllowPartialMatches setting. The constructor turns partial
 * matches on by default.
 */
using System;
using System.Resources;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

using WLConfigUtility;

namespace WebLinkControls
{
	internal class SearchElementWebLink : SearchElement
	{
		LiteralControl SearchText;
		HtmlInputText SearchBox;

		internal SearchElementWebLink( SearchForm MyForm ) : base( MyForm ) 
		{
			AllowPartialMatches = true;
		}

		/// <summary>
		/// Set to true in the constructor and read on each GetSearchCommand call, so a change takes
		/// effect on the next command built.
		/// </summary>
		public bool AllowPartialMatches { get; set; }

		#region Attach controls to the Placeholder and add eventhandlers
		protected override void CreateChildControls()
		{
			base.CreateChildControls();

			SearchText = new LiteralControl();
			SearchBox = new HtmlInputText();
			SearchBox.Attributes.Add( "onkeypress", SearchForm.KeyPressHandler );

			CriteriaDiv.Controls.Add(SearchText);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(SearchBox);
		}
		#endregion

		#region Events
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad (e);

			// The prompt caption is set from m_strings on every request.
			SearchText.Text = m_strings.GetString("STR_ENTER_SEARCH");
		}
		#endregion

		#region Properties

		internal override string HelpStringKey
	    {
	        get
	        {
	            return "STR_WEBLINK_SEARCH_HELP";
	        }
	    }

        internal override string TitleStringKey
        {
            get
            {
                return "STR_WEBLINK_SEARCH";
            }
        }

        internal override string HelpButtonDescriptionKey
        {
            get
            {
                return "STR_WEBLINK_SEARCH_HELP_BUTTON_DESCRIPTION";
            }
        }

        internal override string CloseButtonDescriptionKey
        {
            get
            {
                return "STR_WEBLINK_SEARCH_CLOSE_BUTTON_DESCRIPTION";
            }
        }

		internal override SearchType Type
		{
			get
			{
				return StorageKey;
			}
		}

		internal static SearchType StorageKey
		{
		    get
		    {
		        return SearchType.WebLinkSearch;
		    }
		}
		#endregion

		#region overrides

		/// <summary>
		/// A new processor is created on each call. The box text is passed as is, with null as the
		/// second argument.
		/// </summary>
		internal override string GetSearchCommand()
		{
			SearchPhraseProcessor processor = new SearchPhraseProcessor( m_strings );
			return processor.ProcessPhrase(SearchBox.Value, null, this.Page, AllowPartialMatches);
		}

		/// <summary>
		/// Only the box is cleared; AllowPartialMatches keeps its current value.
		/// </summary>
		internal override void Reset()
		{
			EnsureChildControls();
			SearchBox.Value = "";
		}
		#endregion
	}
}
