/*
 * Lets the user search record series by code, by description, or both, each behind a checkbox that
 * enables its text box. On the server, GetSearchCommand reads a text box only when its checkbox is
 * checked and builds one {LFRM:...} expression from them; Reset clears the checks and the text. On
 * the client, each checkbox's onclick toggles the disabled state of its input. A script placed
 * after the controls fires both handlers once so the inputs start out matching the checkboxes.
 */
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
	/// Represents a search element for the "Record Series" search type.
	/// </summary>
	internal class SearchElementSeries : SearchElement
	{
		#region Controls on this search element
			
		private CheckBox CodeCheckbox;
		private CheckBox DescriptionCheckbox;
		private HtmlInputText CodeInput;
		private HtmlInputText DescriptionInput;

		#endregion

		/// <summary>
		/// Main constructor.
		/// </summary>
		/// <param name="MyForm">The parent SearchForm object.</param>
		internal SearchElementSeries(SearchForm MyForm) : base(MyForm) {}

		/// <summary>
		/// Initializes child controls.
		/// </summary>
		protected override void CreateChildControls()
		{
			base.CreateChildControls();
			
			CodeCheckbox = new CheckBox();
            CodeCheckbox.ID = "CodeCheckbox";
			DescriptionCheckbox = new CheckBox();
            DescriptionCheckbox.ID = "DescriptionCheckbox";

			CodeInput = new HtmlInputText();
			CodeInput.ID = "CodeInput";
			// A key pressed in either box is handled by the form-wide SearchForm.KeyPressHandler
			// script.
			CodeInput.Attributes.Add("onkeypress", SearchForm.KeyPressHandler);
			DescriptionInput = new HtmlInputText();
			DescriptionInput.ID = "DescriptionInput";
			DescriptionInput.Attributes.Add("onkeypress", SearchForm.KeyPressHandler);

			CriteriaDiv.Controls.Add(CodeCheckbox);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(CodeInput);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(DescriptionCheckbox);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(DescriptionInput);
			// This script sits after both checkboxes in the markup, so the elements exist when it
			// runs. It calls their onclick handlers, which are set just below and rendered with
			// the controls, to disable any input whose box is unchecked.
			CriteriaDiv.Controls.Add(new LiteralControl("<script language=javascript>\n" +
				"document.getElementById(\"" + CodeCheckbox.ClientID + "\").onclick();\n" +
				"document.getElementById(\"" + DescriptionCheckbox.ClientID + "\").onclick();\n" +
				"</script>"));

			// The handler disables the input whenever its box is unchecked and enables it again
			// when the box is checked.
			CodeCheckbox.Attributes["onclick"] = "document.getElementById(\"" + CodeInput.ClientID + "\").disabled = !this.checked;";
			DescriptionCheckbox.Attributes["onclick"] = "document.getElementById(\"" + DescriptionInput.ClientID + "\").disabled = !this.checked;";
		}

		/// <summary>
		/// Sets text to localized strings.
		/// </summary>
		/// <param name="e">Contains event data.</param>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			CodeCheckbox.Text = m_strings.GetString("STR_SEARCH_FOR_CODE");
			DescriptionCheckbox.Text = m_strings.GetString("STR_SEARCH_FOR_DESCRIPTION");
		}

		internal override string HelpStringKey
		{
			get
			{
				return "STR_SERIES_SEARCH_HELP";
			}
		}
		internal override string TitleStringKey
		{
			get
			{
				return "STR_SERIES";
			}
		}

        internal override string HelpButtonDescriptionKey
        {
            get { return "STR_SERIES_SEARCH_HELP_BUTTON_DESCRIPTION"; }
        }

        internal override string CloseButtonDescriptionKey
        {
            get { return "STR_SERIES_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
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
				return SearchType.RecordSeriesSearch;
			}
		}

		/// <summary>
		/// Gets the search command string for the selections made in this SearchElement.
		/// </summary>
		internal override string GetSearchCommand()
		{
			bool anythingSelected = false;
			string strSeriesCommand = "{LFRM:";
			// Every clause is followed by a comma, and the last comma is cut off below. For
			// example, both boxes checked with code A1 and description Box "2" give
			// {LFRM:Code="A1",SeriesDesc="Box ""2"""}.
			string strSeparator = ",";

			if (CodeCheckbox.Checked)
			{
				anythingSelected = true;
				// Double quotes in the input are doubled so they stay inside the quoted value.
				strSeriesCommand += "Code=\"" + CodeInput.Value.Replace("\"", "\"" + "\"") + "\"" + strSeparator;
			}
			if (DescriptionCheckbox.Checked)
			{
				anythingSelected = true;
				strSeriesCommand += "SeriesDesc=\"" + DescriptionInput.Value.Replace("\"", "\"" + "\"") + "\"" + strSeparator;
			}
			if (anythingSelected)
			{
				return strSeriesCommand.Substring(0, strSeriesCommand.Length - strSeparator.Length) + "}";
			}
			// With neither box checked the element contributes an empty command.
			return "";
		}

		/// <summary>
		/// Resets the selections made in this search element.
		/// </summary>
		internal override void Reset()
		{
			this.EnsureChildControls();
			CodeCheckbox.Checked = false;
			DescriptionCheckbox.Checked = false;
			CodeInput.Value = "";
			DescriptionInput.Value = "";
		}
	}
}
