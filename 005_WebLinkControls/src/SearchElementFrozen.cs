/*
 * Builds a search pane that limits results by frozen state, using two radio buttons for not frozen
 * or frozen and an optional reason checkbox and text box for frozen documents. CreateChildControls
 * adds the controls and an inline script that disables the reason inputs while "not frozen" is
 * checked. OnLoad sets localized labels, GetSearchCommand turns the checked state into a command,
 * and Reset restores the not-frozen default.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Obnevio.RepositoryAccess;

namespace WebLinkControls
{
	/// <summary>
	/// This class is a search element for frozen documents.
	/// </summary>
	internal class SearchElementFrozen : SearchElement
	{

		private RadioButton NotFrozenButton;  
		private RadioButton FrozenButton;     
		private CheckBox ReasonCheckbox;
		private LiteralControl ReasonLabel;   
		private HtmlInputText ReasonInput;	

		internal SearchElementFrozen(SearchForm MyForm) : base(MyForm)
		{
		}

		#region Inherited members
		protected override void CreateChildControls()
		{
			base.CreateChildControls();

			NotFrozenButton = new RadioButton();
			// Both radio buttons share GroupName, so at most one can be checked.
			NotFrozenButton.GroupName = "FrozenRadio";
			NotFrozenButton.ID = "NotFrozenButton";

			FrozenButton = new RadioButton();
			FrozenButton.GroupName = "FrozenRadio";
			FrozenButton.ID = "FrozenButton";

			ReasonCheckbox = new CheckBox();
			ReasonCheckbox.ID = "ReasonCheckbox";

			ReasonLabel = new LiteralControl();
			
			ReasonInput = new HtmlInputText();
			ReasonInput.ID = "ReasonInput";
			ReasonInput.Attributes.Add("onkeypress", SearchForm.KeyPressHandler);

			CriteriaDiv.Controls.Add(NotFrozenButton);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(FrozenButton);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(ReasonCheckbox);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(ReasonLabel);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(ReasonInput);

			// The script looks up the inputs by ClientID. It runs once right after its definition,
			// so the reason inputs start in the matching enabled state, and again from each
			// onclick set below.
			CriteriaDiv.Controls.Add(new LiteralControl("<script language=javascript>\nfunction EnableFrozenInputs()\n{\n" 
				+ "\tif(document.getElementById(\"" + NotFrozenButton.ClientID + "\").checked)\n\t{\n"
				+ "\t\tdocument.getElementById(\"" + ReasonCheckbox.ClientID + "\").disabled = true;\n"
				+ "\t\tdocument.getElementById(\"" + ReasonInput.ClientID + "\").disabled = true;\n\t}\n"
				+ "\telse\n\t{\n"
				+ "\t\tdocument.getElementById(\"" + ReasonCheckbox.ClientID + "\").disabled = false;\n"
				+ "\t\tdocument.getElementById(\"" + ReasonInput.ClientID + "\").disabled = !document.getElementById(\"" + ReasonCheckbox.ClientID + "\").checked;\n\t}\n}\n\nEnableFrozenInputs();\n</script>"));
			NotFrozenButton.Attributes["onclick"] = "EnableFrozenInputs();";
			FrozenButton.Attributes["onclick"] = "EnableFrozenInputs();";
			ReasonCheckbox.Attributes["onclick"] = "EnableFrozenInputs();";
		}
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad( e );
			NotFrozenButton.Text = m_strings.GetString("STR_FIND_NOT_FROZEN");
			FrozenButton.Text = m_strings.GetString("STR_FIND_FROZEN");
			ReasonCheckbox.Text = m_strings.GetString("STR_SEARCH_FROZEN_REASONS");
			ReasonLabel.Text = m_strings.GetString("STR_REASON");
		}
		internal override string HelpStringKey
		{
			get
			{
				return "STR_FROZEN_SEARCH_HELP";
			}
		}

        internal override string TitleStringKey
		{
			get
			{
				return "STR_FROZEN";
			}
		}

		internal override string HelpButtonDescriptionKey 
		{
			get 
			{
				return "STR_FROZEN_SEARCH_HELP_BUTTON_DESCRIPTION";
			}
		}

		internal override string CloseButtonDescriptionKey 
		{
			get 
			{
				return "STR_FROZEN_SEARCH_CLOSE_BUTTON_DESCRIPTION";
			}
		}

		internal override SearchType Type
		{
			get { return StorageKey; }
		}

		internal static SearchType StorageKey
		{
			get { return SearchType.FrozenSearch; }
		}

		internal override string GetSearchCommand()
		{
			// Anything other than a checked frozen button, including neither button checked, gives
			// "{LFRM:FrozenDocument=N}". Frozen with the reason box checked and reason a"b gives
			// {LFRM:FrozenDocument=Y,FrozenReason="a""b"}. An empty reason or an unchecked box
			// adds no reason.
			string Rtn = "{LFRM:FrozenDocument=";
			if (FrozenButton.Checked)
			{
				Rtn = Rtn + "Y";
				if (ReasonCheckbox.Checked && ReasonInput.Value.Length > 0)
				{
					Rtn = Rtn + ",FrozenReason=\"" + ReasonInput.Value.Replace("\"", "\"\"") + "\"";
				}
			}
			else 
			{
				Rtn = Rtn + "N";
			}

			return Rtn + "}";
		}

		internal override void Reset()
		{
			EnsureChildControls();
			// Not frozen is the default, and the reason text is cleared along with its checkbox.
			NotFrozenButton.Checked = true;
			FrozenButton.Checked = false;
			ReasonCheckbox.Checked = false;
			ReasonInput.Value = "";
		}
        #endregion
    }
}
