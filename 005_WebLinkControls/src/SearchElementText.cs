/*
 * Builds the free-text search panel and turns what the user enters into a search command string.
 * CreateChildControls creates a first phrase box, five mutually exclusive operator radios, a
 * "within" distance row, a second phrase box and fuzzy-match controls. OnLoad resets the controls
 * to their defaults on the first request and assigns localized captions on every request. The
 * operator radios and fuzzy checkbox post back, and their handlers show or hide the dependent
 * rows. GetSearchCommand and GetFuzzyPrefix read the control values, clamp the numbers, write the
 * cleaned numbers back into the boxes and build the query text.
 */
using System;
using System.Resources;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

using WLConfigUtility;

namespace WebLinkControls
{
	/// <summary>
	/// Text-search criteria element; it uses CriteriaDiv, m_strings and m_SearchForm-style form
	/// wiring from SearchElement rather than declaring them here.
	/// </summary>
	internal class SearchElementText : SearchElement
	{
		/// <summary>
		/// These control fields are assigned only in CreateChildControls, so they are null until it
		/// runs; that is why Reset and OnLoad call EnsureChildControls before touching them.
		/// </summary>
		LiteralControl PhraseBoxText;
		RadioButton PhraseRadio;
		RadioButton AndRadio;
		RadioButton OrRadio;
		RadioButton NotRadio;
		RadioButton WithinRadio;
		LiteralControl WithinBoxText;
		CheckBox FuzzyBox;
		LiteralControl FuzzyCriteriaText;
		RadioButton FuzzyNumberRadio;
		RadioButton FuzzyPercentageRadio;
		HtmlGenericControl WithinParagraph;
		HtmlGenericControl Phrase2Paragraph;
		HtmlGenericControl FuzzyCriteriaParagraph;
		HtmlInputText SearchPhrase1Box;
		HtmlInputText WithinBox;
		HtmlSelect WithinSelect;
		HtmlInputText SearchPhrase2Box;
		HtmlInputText FuzzyNumberBox;
		HtmlInputText FuzzyPercentageBox;

		internal SearchElementText( SearchForm MyForm ) : base( MyForm )
		{
		}

		#region Attach controls to the Placeholder and add eventhandlers

		/// <summary>
		/// The base call comes first, and the whole tree built here is attached to CriteriaDiv only
		/// in the last step.
		/// </summary>
		protected override void CreateChildControls()
		{
			base.CreateChildControls();

			HtmlGenericControl TextDiv = new HtmlGenericControl( "span" );

			HtmlGenericControl SearchPhraseDiv = new HtmlGenericControl( "div" );
			PhraseBoxText = new LiteralControl( "" );
			SearchPhrase1Box = new HtmlInputText();
			SearchPhrase1Box.Size = 20;
			// Wires the client-side keypress script supplied by SearchForm onto the phrase box;
			// the second phrase box gets the same script.
			SearchPhrase1Box.Attributes.Add( "onkeypress", SearchForm.KeyPressHandler );
			SearchPhraseDiv.Controls.Add(PhraseBoxText);
			SearchPhraseDiv.Controls.Add(SearchPhrase1Box);

			HtmlGenericControl BooleanRadioDiv = new HtmlGenericControl( "div" );
			// All five radios share the group name "BooleanType", so the browser lets only one be
			// checked. AutoPostBack sends each change to the server, where
			// BooleanRadio_CheckedChanged updates which rows are visible.
			PhraseRadio = new RadioButton() { ID = "PhraseRadio" };
			PhraseRadio.GroupName = "BooleanType";
			PhraseRadio.AutoPostBack = true;
			AndRadio = new RadioButton() { ID = "AndRadio" };
			AndRadio.GroupName = "BooleanType";
			AndRadio.AutoPostBack = true;
			OrRadio = new RadioButton() { ID = "OrRadio" };
			OrRadio.GroupName = "BooleanType";
			OrRadio.AutoPostBack = true;
			NotRadio = new RadioButton() { ID = "NotRadio" };
			NotRadio.GroupName = "BooleanType";
			NotRadio.AutoPostBack = true;
			WithinRadio = new RadioButton() { ID = "WithinRadio" };
			WithinRadio.GroupName = "BooleanType";
			WithinRadio.AutoPostBack = true;
			PhraseRadio.CheckedChanged += new EventHandler( this.BooleanRadio_CheckedChanged );
			AndRadio.CheckedChanged += new EventHandler( this.BooleanRadio_CheckedChanged );
			OrRadio.CheckedChanged += new EventHandler( this.BooleanRadio_CheckedChanged );
			NotRadio.CheckedChanged += new EventHandler( this.BooleanRadio_CheckedChanged );
			WithinRadio.CheckedChanged += new EventHandler( this.BooleanRadio_CheckedChanged );
			
			BooleanRadioDiv.Controls.Add(PhraseRadio);
			BooleanRadioDiv.Controls.Add(AndRadio);
			BooleanRadioDiv.Controls.Add(OrRadio);
			BooleanRadioDiv.Controls.Add(NotRadio);
			BooleanRadioDiv.Controls.Add(WithinRadio);

			WithinParagraph = new HtmlGenericControl( "div" );
			WithinBoxText = new LiteralControl( "" );
			WithinBox = new HtmlInputText();
			WithinBox.Size = 3;
			WithinSelect = new HtmlSelect();
			// Item values act as multipliers for the within distance, and their texts stay blank
			// until OnLoad fills them by index. For example, selecting value 10 with distance 3
			// makes GetSearchCommand emit ^30.
			WithinSelect.Items.Add(new System.Web.UI.WebControls.ListItem( "", "1"));
			WithinSelect.Items.Add(new System.Web.UI.WebControls.ListItem( "", "10"));
			WithinSelect.Items.Add(new System.Web.UI.WebControls.ListItem( "", "50"));
			WithinParagraph.Controls.Add(WithinBoxText);
			WithinParagraph.Controls.Add(WithinBox);
			WithinParagraph.Controls.Add(WithinSelect);

			Phrase2Paragraph = new HtmlGenericControl( "div" );
			SearchPhrase2Box = new HtmlInputText();
			SearchPhrase2Box.Size = 20;
			SearchPhrase2Box.Attributes.Add( "onkeypress", SearchForm.KeyPressHandler );
			Phrase2Paragraph.Controls.Add(SearchPhrase2Box);

			TextDiv.Controls.Add(SearchPhraseDiv);
			TextDiv.Controls.Add(BooleanRadioDiv);
			TextDiv.Controls.Add(WithinParagraph);
			TextDiv.Controls.Add(Phrase2Paragraph);

			LiteralControl FuzzyDivider = new LiteralControl( "<hr>" );

			HtmlGenericControl FuzzyBoxDiv = new HtmlGenericControl( "div" );
			FuzzyBox = new CheckBox();
			FuzzyBox.AutoPostBack = true;
			FuzzyBox.CheckedChanged += new EventHandler( this.FuzzyBox_CheckedChanged );
			FuzzyBoxDiv.Controls.Add(FuzzyBox);

			FuzzyCriteriaParagraph = new HtmlGenericControl( "div" );
			FuzzyCriteriaText = new LiteralControl("");
			// The "FuzzyType" group makes the number and percentage options exclusive. Unlike the
			// operator radios they do not post back, and only GetFuzzyPrefix reads them.
			FuzzyNumberRadio = new RadioButton();
			FuzzyNumberRadio.GroupName = "FuzzyType";
			FuzzyNumberBox = new HtmlInputText();
			FuzzyNumberBox.Size = 3;
			FuzzyPercentageRadio = new RadioButton();
			FuzzyPercentageRadio.GroupName = "FuzzyType";
			FuzzyPercentageBox = new HtmlInputText();
			FuzzyPercentageBox.Size = 3;
			FuzzyCriteriaParagraph.Controls.Add(FuzzyCriteriaText);
			FuzzyCriteriaParagraph.Controls.Add(FuzzyNumberRadio);
			FuzzyCriteriaParagraph.Controls.Add(FuzzyNumberBox);
			FuzzyCriteriaParagraph.Controls.Add( new LiteralControl("<br>"));
			FuzzyCriteriaParagraph.Controls.Add(FuzzyPercentageRadio);
			FuzzyCriteriaParagraph.Controls.Add(FuzzyPercentageBox);

			CriteriaDiv.Controls.Add(TextDiv);
		}
		#endregion

		#region Overrides
		/// <summary>
		/// Restores the defaults: phrase mode, empty phrase boxes, fuzzy off in number mode,
		/// distance 10, fuzzy number 1 and percentage 15. The handlers are then called directly
		/// with null arguments, which they ignore, so row visibility matches the new state without
		/// a postback.
		/// </summary>
		internal override void Reset()
		{
			EnsureChildControls();
			PhraseRadio.Checked = true;
			AndRadio.Checked = false;
			OrRadio.Checked = false;
			NotRadio.Checked = false;
			WithinRadio.Checked = false;
			SearchPhrase1Box.Value = "";
			SearchPhrase2Box.Value = "";
			FuzzyBox.Checked = false;
			FuzzyNumberRadio.Checked = true;
			WithinBox.Value = "10";
			FuzzyNumberBox.Value = "1";
			FuzzyPercentageBox.Value = "15";
			this.BooleanRadio_CheckedChanged(null, null);
			this.FuzzyBox_CheckedChanged(null, null);
		}

		/// <summary>
		/// Returns "" when fuzzy search is off. Otherwise it parses the active box, and text that
		/// fails to convert, including empty text, leaves the starting value of 1. The letter count
		/// is clamped to 0..9, while the percentage is only floored at 0. For example, number "12"
		/// becomes 9 and gives "##9111", and percentage "abc" gives "#1111".
		/// </summary>
		internal string GetFuzzyPrefix()
		{
			string FuzzyPrefix;
			if ( FuzzyBox.Checked )
			{
				if ( FuzzyNumberRadio.Checked )
				{
					int FuzzyNumber = 1;
					try{FuzzyNumber = Convert.ToInt32(FuzzyNumberBox.Value);}
					catch{}
					if(FuzzyNumber < 0)
						FuzzyNumber = 0;
					if(FuzzyNumber > 9)
						FuzzyNumber = 9;
					// Writing the clamped value back means the box shows the number that was
					// actually used.
					FuzzyNumberBox.Value = FuzzyNumber.ToString();
					FuzzyPrefix = "##" + FuzzyNumberBox.Value;
				}
				else
				{
					int FuzzyPercentage = 1;
					try{FuzzyPercentage = Convert.ToInt32(FuzzyPercentageBox.Value);}
					catch{}
					if(FuzzyPercentage < 0)
						FuzzyPercentage = 0;
					FuzzyPercentageBox.Value = FuzzyPercentage.ToString();
					FuzzyPrefix = "#" + FuzzyPercentageBox.Value;
				}

				FuzzyPrefix = FuzzyPrefix + "111";
			}
			else
			{
				FuzzyPrefix = "";
			}
			return FuzzyPrefix;
		}

		/// <summary>
		/// Returns "" when both phrase boxes are empty. In phrase mode, or when the second box is
		/// empty, only the first phrase is filtered, with true as the flag. If only the second box
		/// is filled, that phrase is used alone. When both are filled, each phrase is filtered with
		/// false and then joined: "(a &amp; b)", "(a | b)", "(a - b)" or, for within, "a ^N b".
		/// </summary>
		internal override string GetSearchCommand()
		{
			string SearchCommand = "";
			if( SearchPhrase1Box.Value.Length > 0 || SearchPhrase2Box.Value.Length > 0)
			{
				string Phrase1 = SearchPhrase1Box.Value;
				string Phrase2 = SearchPhrase2Box.Value;
				if( PhraseRadio.Checked || SearchPhrase2Box.Value.Length == 0 )
				{
					SearchCommand = SearchFilterService.FilterTextSearchWithOperator(Phrase1, true);
				}
				else 
				{
					if(SearchPhrase1Box.Value.Length == 0)
					{
						SearchCommand = SearchFilterService.FilterTextSearchWithOperator(Phrase2, true);
					}
					else
					{
						Phrase1 = SearchFilterService.FilterTextSearchWithOperator(Phrase1, false);
						Phrase2 = SearchFilterService.FilterTextSearchWithOperator(Phrase2, false);
						if( AndRadio.Checked )
						{
							SearchCommand = "(" + Phrase1 + " & " + Phrase2 + ")";
						}
						else if( OrRadio.Checked )
						{
							SearchCommand = "(" + Phrase1 + " | " + Phrase2 + ")";
						}
						else if( NotRadio.Checked )
						{
							SearchCommand = "(" + Phrase1 + " - " + Phrase2 + ")";
						}
						else
						{
							// If the distance does not convert it stays 10, and negative values
							// become 0. The cleaned value is written back to the box.
							int Within = 10;
							try{Within = Convert.ToInt32(WithinBox.Value);}
							catch{}
							if(Within < 0)
								Within = 0;
							WithinBox.Value = Within.ToString();
							// N is the selected item value (1, 10 or 50) times the distance. For
							// example, value 50 with distance 2 gives "a ^100 b".
							SearchCommand = Phrase1 + " ^" + (Convert.ToInt32(WithinSelect.Value) * Within ).ToString() + " " + Phrase2;
						}
					}
				}
			}
			return SearchCommand;
		}
		#endregion

		#region Events

		/// <summary>
		/// Reset runs only on the first request so that values posted back by the user are not
		/// overwritten. Captions are set on every request from m_strings.
		/// </summary>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad (e);
			this.EnsureChildControls();

			if(!Page.IsPostBack)
				this.Reset();

			// Set up strings based on language
			PhraseBoxText.Text = m_strings.GetString("STR_PHRASE") + "<br>";
			PhraseRadio.Text = m_strings.GetString("STR_PHRASE");
			AndRadio.Text = m_strings.GetString("STR_AND");
			OrRadio.Text = m_strings.GetString("STR_OR");
			// The appended "<br>" starts a new line after the NOT option, so the within option
			// sits on its own line.
			NotRadio.Text = m_strings.GetString("STR_NOT") + "<br>";
			WithinRadio.Text = m_strings.GetString("STR_WITHIN");
			WithinBoxText.Text = m_strings.GetString("STR_WITHIN");
			// The captions are assigned by index, so they depend on the order of the three
			// Items.Add calls in CreateChildControls.
			WithinSelect.Items[0].Text = m_strings.GetString("STR_WORDS");
			WithinSelect.Items[1].Text = m_strings.GetString("STR_SENTENCES_WORDS");
			WithinSelect.Items[2].Text = m_strings.GetString("STR_PARAGRAPHS_WORDS");
			FuzzyBox.Text = m_strings.GetString("STR_FUZZY_SEARCH");
			FuzzyCriteriaText.Text = m_strings.GetString("STR_CRITERIA") + ":<br>";
			FuzzyNumberRadio.Text = m_strings.GetString("STR_NUMBER_OF_LETTERS") + ":";
			FuzzyPercentageRadio.Text = m_strings.GetString("STR_PERCENTAGE_OF_WORD") + ":";
		}
		#endregion

		#region Properties

		internal override string HelpStringKey
	    {
	        get
	        {
	            return "STR_TEXT_SEARCH_HELP";
	        }
	    }

        internal override string TitleStringKey
        {
            get
            {
                return "STR_TEXT";
            }
        }

        internal override string HelpButtonDescriptionKey
        {
            get
            {
                return "STR_TEXT_SEARCH_HELP_BUTTON_DESCRIPTION";
            }
        }

        internal override string CloseButtonDescriptionKey
        {
            get
            {
                return "STR_TEXT_SEARCH_CLOSE_BUTTON_DESCRIPTION";
            }
        }

		/// <summary>
		/// Type returns the static StorageKey, so the same SearchType value is also available
		/// without an instance.
		/// </summary>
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
		        return SearchType.TextSearch;
		    }
		}
		#endregion

		#region Event Handlers
		/// <summary>
		/// The second phrase row is hidden only in phrase mode, and the within row is shown only in
		/// within mode.
		/// </summary>
		private void BooleanRadio_CheckedChanged(object sender, EventArgs e)
		{
			this.Phrase2Paragraph.Visible = !PhraseRadio.Checked;
			this.WithinParagraph.Visible = WithinRadio.Checked;
		}

		private void FuzzyBox_CheckedChanged(object sender, EventArgs e)
		{
			this.FuzzyCriteriaParagraph.Visible = FuzzyBox.Checked;
		}
		#endregion

		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender (e);
		}
	}
}
