/*
 * Offers a checkbox list of document relationship labels plus an And/Or choice, and turns the
 * checked items into one parenthesized search expression. On the first request OnLoad reads every
 * link type from the repository into a view-state dictionary of key to label. On every request it
 * rebuilds one checkbox per entry from that dictionary so posted checks can load. GetSearchCommand
 * joins the checked keys, and Reset clears the checks and restores And. CreateChildControls must
 * run before OnLoad, which fills CheckboxesDiv and RelationshipCheckboxes.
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
	/// Represents a search element for the "Relationship" search type.
	/// </summary>
	internal class SearchElementRelationship : SearchElement
	{
		#region Controls on this search element

		private LiteralControl RelationshipSelectText;
		/// <summary>
		/// Filled only in OnLoad, in the dictionary's order, so GetSearchCommand and Reset see an
		/// empty list if they run before OnLoad.
		/// </summary>
		private List<CheckBox> RelationshipCheckboxes;
		private HtmlGenericControl CheckboxesDiv;
		private LiteralControl MultipleText;
		private RadioButton AndButton;
		private RadioButton OrButton;

		#endregion

		/// <summary>
		/// Main constructor.
		/// </summary>
		/// <param name="MyForm">The parent SearchForm object.</param>
		internal SearchElementRelationship(SearchForm MyForm) : base(MyForm) {}

		/// <summary>
		/// Initializes child controls.
		/// </summary>
		protected override void CreateChildControls()
		{
			base.CreateChildControls();

			RelationshipSelectText = new LiteralControl();
			RelationshipCheckboxes = new List<CheckBox>();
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
			AndButton.GroupName = "RelationshipBoolean";
			OrButton = new RadioButton() { ID = "OrButton" };
			OrButton.GroupName = "RelationshipBoolean";

			CriteriaDiv.Controls.Add(RelationshipSelectText);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(CheckboxesDiv);
			CriteriaDiv.Controls.Add(MultipleText);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(AndButton);
			CriteriaDiv.Controls.Add(OrButton);

		}

		/// <summary>
		/// Populates this page with relationships from the repository and sets text to localized strings.
		/// </summary>
		/// <param name="e">Contains event data.</param>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);

			RelationshipSelectText.Text = m_strings.GetString("STR_FIND_DOCUMENTS_RELATIONSHIPS");
			MultipleText.Text = m_strings.GetString("STR_COMBINE_MULTIPLE");
			AndButton.Text = m_strings.GetString("STR_AND");
			OrButton.Text = m_strings.GetString("STR_OR");

			if (!this.Page.IsPostBack)
			{
				// And is the default only on the first request; on postbacks the posted radio
				// choice stands.
				AndButton.Checked = true;
                // With no connection nothing is fetched, Relationships stays null, and the loop
                // below builds no checkboxes.
                if (m_SearchForm.Connection != null)
                {
                    try
                    {
                        // Assigned before reading, so an exception part-way leaves the entries
                        // read so far in view state, and they still become checkboxes.
                        Relationships = new Dictionary<string, string>();
                        using (EntryLinkTypeInfoReader reader = EntryLinkType.EnumAll(m_SearchForm.Connection.Session))
                        {
                            foreach (IEntryLinkTypeInfo linkTypeObject in reader)
                            {
                                EntryLinkTypeInfo linkType = (EntryLinkTypeInfo)linkTypeObject;
                                // A link type whose two labels differ yields two entries, one per
                                // direction. For example, Id 3 with labels Parent and Child gives
                                // RELATIONSRC=3 mapping to Parent and RELATIONDST=3 mapping to
                                // Child, while equal labels give the single RELATION=3.
                                if (!linkType.SourceLabel.Equals(linkType.TargetLabel))
                                {
                                    Relationships.Add("RELATIONSRC=" + linkType.Id.ToString(), linkType.SourceLabel);
                                    Relationships.Add("RELATIONDST=" + linkType.Id.ToString(), linkType.TargetLabel);
                                }
                                else
                                {
                                    Relationships.Add("RELATION=" + linkType.Id.ToString(), linkType.SourceLabel);
                                }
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
                        // The error reaches the user as an alert script added to this element's
                        // own Controls, with the message passed through JSEscape before it goes
                        // into the script literal.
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

			// This runs on every request, not just the first, because checkboxes are created
			// dynamically and must be rebuilt from view state each time for their posted state to
			// load. If the first load had no connection, Relationships is null here and no
			// checkboxes are built.
			foreach (KeyValuePair<string, string> pair in Relationships ?? new Dictionary<string, string>())
			{
				HtmlGenericControl newDiv = new HtmlGenericControl("div");
				newDiv.Attributes["class"] = "SearchFormCheckbox";
				newDiv.Attributes["role"] = "listitem";
				CheckboxesDiv.Controls.Add(newDiv);

				CheckBox newRelationshipCheckbox = new CheckBox();
				// The value attribute carries the dictionary key (such as RELATIONSRC=3) that
				// GetSearchCommand reads back; the label is only display text.
				newRelationshipCheckbox.InputAttributes.Add("value", pair.Key);
				newRelationshipCheckbox.Text = this.Page.Server.HtmlEncode(pair.Value);
				newRelationshipCheckbox.InputAttributes["tabindex"] = "-1";
				newDiv.Controls.Add(newRelationshipCheckbox);
				RelationshipCheckboxes.Add(newRelationshipCheckbox);
			}

		}

		/// <summary>
		/// Gets or sets a Dictionary of relationship IDs and relationship names from the repository.
		/// </summary>
		private Dictionary<string, string> Relationships
		{
			// Kept in view state because the repository is queried only on the first request;
			// postbacks rebuild the checkboxes from this copy.
			get { return (Dictionary<string, string>)ViewState["Relationships"]; }
			set { ViewState["Relationships"] = value; }
		}

		internal override string HelpStringKey
		{
			get
			{
				return "STR_RELATIONSHIP_SEARCH_HELP";
			}
		}

		internal override string TitleStringKey
		{
			get
			{
				return "STR_RELATIONSHIP";
			}
		}

        internal override string HelpButtonDescriptionKey
        {
            get { return "STR_RELATIONSHIP_SEARCH_HELP_BUTTON_DESCRIPTION"; }
        }

        internal override string CloseButtonDescriptionKey
        {
            get { return "STR_RELATIONSHIP_SEARCH_CLOSE_BUTTON_DESCRIPTION"; }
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
				return SearchType.RelationshipSearch;
			}
		}

		/// <summary>
		/// Gets the search command string for the selections made in this SearchElement.
		/// </summary>
		internal override string GetSearchCommand()
        {
			bool relationshipSelected = false;
			string strRelationshipCommand = "(";
			// Each checked box adds {LF:key} followed by a separator, so whenever anything is
			// checked the string ends with one surplus separator.
			foreach (CheckBox relationship in RelationshipCheckboxes)
			{
				if (relationship.Checked)
				{
					relationshipSelected = true;
					strRelationshipCommand += "{LF:" + relationship.InputAttributes["value"] + "}";
					// OrButton alone decides; whenever it is not checked the items are joined with
					// And.
					strRelationshipCommand += OrButton.Checked ? " | " : " & ";
				}
			}

			// Both separators are three characters long, so either branch trims the same tail. For
			// example, keys RELATIONSRC=3 and RELATION=7 with Or give "({LF:RELATIONSRC=3} |
			// {LF:RELATION=7})".
			if (relationshipSelected)
			{
				if (OrButton.Checked)
				{
					return strRelationshipCommand.Substring(0,
						strRelationshipCommand.Length - " | ".Length) + ")";
				}
				else
				{
					return strRelationshipCommand.Substring(0,
						strRelationshipCommand.Length - " & ".Length) + ")";
				}
			}
            // With no checked relationship the result is an empty command rather than "()".
            return "";
		}

		/// <summary>
		/// Resets the selections made in this search element.
		/// </summary>
		internal override void Reset()
		{
			// Builds the child controls if they do not exist yet so the fields below are not null;
			// the checkboxes themselves exist only once OnLoad has run.
			this.EnsureChildControls();
			foreach (CheckBox relationship in RelationshipCheckboxes)
			{
				relationship.Checked = false;
			}
			AndButton.Checked = true;
			OrButton.Checked = false;
		}
	}
}
