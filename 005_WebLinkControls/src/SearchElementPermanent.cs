using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Text;

namespace WebLinkControls
{
	/// <summary>
	/// Represents a search element for the "Permanent" search type.
	/// </summary>
	internal class SearchElementPermanent : SearchElement
	{
		#region Controls on this search element

		private RadioButton NonPermanentButton;
		private RadioButton PermanentButton;

		#endregion

		/// <summary>
		/// Main constructor.
		/// </summary>
		/// <param name="MyForm">The parent SearchForm object.</param>
		internal SearchElementPermanent(SearchForm MyForm) : base(MyForm) {}

		/// <summary>
		/// Initializes child controls.
		/// </summary>
		protected override void CreateChildControls()
		{
			base.CreateChildControls();

			NonPermanentButton = new RadioButton();
			// Both buttons share one group name so the browser lets only one be checked at a time.
			NonPermanentButton.GroupName = "PermanentRadio";
			PermanentButton = new RadioButton();
			PermanentButton.GroupName = "PermanentRadio";

			CriteriaDiv.Controls.Add(NonPermanentButton);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(PermanentButton);
		}

		/// <summary>
		/// Sets text to localized strings.
		/// </summary>
		/// <param name="e">Contains event data.</param>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			NonPermanentButton.Text = m_strings.GetString("STR_FIND_NON_PERMANENT");
			PermanentButton.Text = m_strings.GetString("STR_FIND_PERMANENT");
			// The default is applied only on the first request; on postback the posted selection
			// must win.
			if (!this.Page.IsPostBack)
			{
				NonPermanentButton.Checked = true;
			}
		}

		internal override string HelpStringKey
		{
			get
			{
				return "STR_PERMANENT_SEARCH_HELP";
			}
		}

		internal override string TitleStringKey
		{
			get
			{
				return "STR_PERMANENT_RECORDS";
			}
		}

		internal override string HelpButtonDescriptionKey
		{
		    get { return "STR_PERMANENT_RECORDS_SEARCH_HELP_BUTTON_DESCRIPTION"; }
		}

		internal override string CloseButtonDescriptionKey
		{
		    get { return "STR_PERMANENT_RECORDS_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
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
				return SearchType.PermanentSearch;
			}
		}

		/// <summary>
		/// Gets the search command string for the selections made in this SearchElement.
		/// </summary>
		internal override string GetSearchCommand()
		{
			// The command is always emitted, even with no choice made: with neither button checked
			// it yields "{LFRM:PermanentRecord=N}", so this element never contributes an empty
			// string.
			string strRecordCommand = "{LFRM:PermanentRecord=";
			strRecordCommand += PermanentButton.Checked ? "Y" : "N";
			strRecordCommand += "}";

			return strRecordCommand;
		}

		/// <summary>
		/// Resets the selections made in this search element.
		/// </summary>
		internal override void Reset()
		{
			// Reset can run before the control tree is built, so the buttons are created first to
			// avoid touching null fields.
			this.EnsureChildControls();
			NonPermanentButton.Checked = true;
			PermanentButton.Checked = false;
		}
	}
}
