/*
 * Offers a checkbox list of tag names plus an And/Or choice, and turns the checked tags into one
 * parenthesized search expression. On the first request OnLoad reads the tags returned by
 * Tag.EnumAuthorized for the form's session into a view-state list. On every request it rebuilds
 * one checkbox per name from that list so posted checks can load. GetSearchCommand joins one Tags
 * clause per checked box, and Reset clears the checks and restores And. CreateChildControls has to
 * run before OnLoad, which fills CheckboxesDiv and TagCheckboxes.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Text;

using Obnevio.RepositoryAccess;
using Util;
using WebLinkCommon;
using WLConfigUtility;

namespace WebLinkControls
{
	/// <summary>
	/// Represents a search element for the Tag search type.
	/// </summary>
	internal class SearchElementTags : SearchElement
	{
		#region Controls on this search element

		private LiteralControl TagSelectText;
		/// <summary>
		/// Built in OnLoad in the order of Tags and empty until then, so GetSearchCommand and Reset
		/// find nothing to read or clear before OnLoad.
		/// </summary>
		private List<CheckBox> TagCheckboxes;
		private HtmlGenericControl CheckboxesDiv;
		private LiteralControl MultipleText;
		private RadioButton AndButton;
		private RadioButton OrButton;

		#endregion

		/// <summary>
		/// Main constructor.
		/// </summary>
		/// <param name="MyForm">The parent SearchForm object.</param>
		internal SearchElementTags(SearchForm MyForm) : base(MyForm) {}

		/// <summary>
		/// Initializes child controls.
		/// </summary>
		protected override void CreateChildControls()
		{
			base.CreateChildControls();

			TagSelectText = new LiteralControl();
			TagCheckboxes = new List<CheckBox>();
			CheckboxesDiv = new HtmlGenericControl("div");
			CheckboxesDiv.Attributes["class"] = "SearchFormCheckboxesList";
			CheckboxesDiv.Attributes["role"] = "list";
			// The list container is the single Tab stop, since each checkbox gets tabindex -1 in
			// OnLoad. Keys pressed inside it go to the script from
			// Wcag.GetColumnListKeydownHandler.
			CheckboxesDiv.Attributes["tabindex"] = "0";
			CheckboxesDiv.Attributes["onkeydown"] = Wcag.GetColumnListKeydownHandler();

			MultipleText = new LiteralControl();
			AndButton = new RadioButton() { ID = "AndButton" };
			AndButton.GroupName = "TagBoolean";
			OrButton = new RadioButton() { ID = "OrButton" };
			OrButton.GroupName = "TagBoolean";

			CriteriaDiv.Controls.Add(TagSelectText);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(CheckboxesDiv);
			CriteriaDiv.Controls.Add(MultipleText);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(AndButton);
			CriteriaDiv.Controls.Add(OrButton);
		}

		/// <summary>
		/// Populates this page with tags from the repository and sets text to localized strings.
		/// </summary>
		/// <param name="e">Contains event data.</param>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);

			TagSelectText.Text = m_strings.GetString("STR_FIND_DOCUMENTS_TAGS");
			MultipleText.Text = m_strings.GetString("STR_COMBINE_MULTIPLE");
			AndButton.Text = m_strings.GetString("STR_AND");
			OrButton.Text = m_strings.GetString("STR_OR");

			if (!this.Page.IsPostBack)
			{
				// And is set only on the first request; postbacks keep the radio choice the user
				// posted.
				AndButton.Checked = true;
                // Without a connection Tags stays null and the loop below produces no checkboxes.
                if (m_SearchForm.Connection != null)
                {
                    try
                    {
                        // Assigned before reading, so names read before an exception remain in
                        // view state and still become checkboxes.
                        Tags = new List<string>();
                        using (TagInfoReader reader = Tag.EnumAuthorized(m_SearchForm.Connection.Session))
                        {
                            foreach (ITagInfo tagObject in reader)
                            {
                                TagInfo tag = (TagInfo)tagObject;
                                Tags.Add(tag.Name);
                            }
                        }
                    }
                    catch (ObnevioRepositoryException lerepoex)
                    {
                        // A lost connection is reported to the owning form before the message is
                        // shown and logged.
                        if (LFError.IsDisconnected(lerepoex))
                        {
                            m_SearchForm.OnDisconnected(new EventArgs());
                        }
                        // The error is shown as an alert script added to this element's Controls,
                        // with the message passed through JSEscape before it enters the script
                        // literal.
                        Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + lerepoex.Message.JSEscape() + "\");</script>"));
                        Logger.WriteLogEntry(lerepoex, WLLogLevel.Error);
                    }
                    catch (Exception ex)
                    {
                        Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + ex.Message.JSEscape() + "\");</script>"));
                        Logger.WriteLogEntry(ex, WLLogLevel.Error);
                    }
                }
			}
			// Runs on every request because the checkboxes are dynamic and must be recreated each
			// time for their posted state to load. A List keeps duplicates, so a repeated name
			// gives a repeated checkbox.
			foreach (string tag in Tags ?? new List<string>())
			{
			    HtmlGenericControl newDiv = new HtmlGenericControl("div");
			    newDiv.Attributes["class"] = "SearchFormCheckbox";
			    newDiv.Attributes["role"] = "listitem";
			    CheckboxesDiv.Controls.Add(newDiv);

			    CheckBox newTagCheckbox = new CheckBox();
			    // The name goes through XssHelper here and comes back through
			    // XssHelper.GetCheckBoxValue in GetSearchCommand, so the two calls must stay
			    // paired. The visible text is HTML-encoded separately.
			    XssHelper.SetCheckBoxValue(newTagCheckbox, tag);
			    newTagCheckbox.Text = this.Page.Server.HtmlEncode(tag);
                newTagCheckbox.InputAttributes["tabindex"] = "-1";
				newDiv.Controls.Add(newTagCheckbox);
			    TagCheckboxes.Add(newTagCheckbox);
			}

		}

		/// <summary>
		/// Gets or sets a list of tag names in the repository.
		/// </summary>
		private List<string> Tags
		{
			// Kept in view state because tags are read from the repository only on the first
			// request; postbacks rebuild the checkboxes from this copy.
			get { return (List<string>)ViewState["Tags"]; }
			set { ViewState["Tags"] = value; }
		}

		internal override string HelpStringKey
		{
			get
			{
				return "STR_TAG_SEARCH_HELP";
			}
		}
		internal override string TitleStringKey
		{
			get
			{
				return "STR_TAGS";
			}
		}

        internal override string HelpButtonDescriptionKey
        {
            get { return "STR_TAGS_SEARCH_HELP_BUTTON_DESCRIPTION"; }
        }

        internal override string CloseButtonDescriptionKey
        {
            get { return "STR_TAGS_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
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
				return SearchType.TagSearch;
			}
		}

		/// <summary>
		/// Gets the search command string for the selections made in this SearchElement.
		/// </summary>
		internal override string GetSearchCommand()
		{
			bool tagSelected = false;
            string strTagCommand = "(";
			// Each checked box adds {LF:Tags="name"} with embedded quotes doubled, then a
			// separator that is trimmed after the loop. For example, tags A and B with And give
			// ({LF:Tags="A"} & {LF:Tags="B"}).
			foreach (CheckBox tag in TagCheckboxes)
			{
				if (tag.Checked)
				{
					tagSelected = true;
                    strTagCommand += "{LF:Tags=\"" + XssHelper.GetCheckBoxValue(tag).Replace("\"", "\"\"") + "\"}";
					strTagCommand += OrButton.Checked ? " | " : " & ";
				}
			}
			if (tagSelected)
			{
				// Both separators are three characters long, so either branch removes exactly the
				// one trailing separator before closing the parenthesis.
				if (OrButton.Checked)
				{
					return strTagCommand.Substring(0,
						strTagCommand.Length - " | ".Length) + ")";
				}
				else
				{
					return strTagCommand.Substring(0,
						strTagCommand.Length - " & ".Length) + ")";
				}
			}
            // With no checked tag the element contributes an empty command rather than "()".
            return "";
		}

		/// <summary>
		/// Resets the selections made in this search element.
		/// </summary>
		internal override void Reset()
		{
			// Creates the child controls if needed so the fields below are not null; the tag
			// checkboxes themselves appear only after OnLoad.
			this.EnsureChildControls();
			foreach (CheckBox tag in TagCheckboxes)
			{
				tag.Checked = false;
			}
			AndButton.Checked = true;
			OrButton.Checked = false;
		}
	}
}
