/*
 * Builds a search pane where the user picks a template from a drop-down, fills in that template's
 * fields and gets back a search command string. On the first request OnLoad fills the drop-down
 * from the repository's template cache, keeping only names in the configured list, or every
 * template when the list is empty. Selecting a template, directly or from OnPreRender after a
 * property changed, rebuilds one FieldInput per template field inside m_FieldDiv and reuses
 * existing inputs by index. The field count is kept in view state so LoadViewState can recreate
 * the same number of inputs on postback. Form logic rules link parent fields to dependent fields,
 * whose option lists are refilled from the rule's query or from the distinct values of the rule's
 * bound table, each capped by DynamicFieldLimit.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Collections;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Collections.Generic;

using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Data;

using WebLinkCommon;
using WLConfigUtility;

using Util;

namespace WebLinkControls
{

	//The SearchElement object provides a pane for users to specify search criteria 
	//objects when searching documents in a repository.
	internal class SearchElementField : SearchElement
	{
		private bool m_ShowTemplateDropDown;
		private string m_TemplateDisplayed;
		private ArrayList m_TemplatesInList;
		/// <summary>
		/// Each flag is set by its public setter and cleared at the end of the constructor and of
		/// OnPreRender, so OnPreRender reapplies a property only when it was assigned after
		/// construction.
		/// </summary>
		private bool hasChangedShowTemplateDropDown = false;
		private bool hasChangedTemplateDisplayed = false;
		private bool hasChangedTemplatesInList = false;

		#region Custom properties

		public bool ShowTemplateDropDown 
		{ 
			get { return m_ShowTemplateDropDown; } 
			set { hasChangedShowTemplateDropDown = true; m_ShowTemplateDropDown = value; } 
		}
		
		public string TemplateDisplayed 
		{ 
			get { return m_TemplateDisplayed; } 
			set { hasChangedTemplateDisplayed = true; m_TemplateDisplayed = value; } 
		}

		public int DynamicFieldLimit { get; set; }
		

		/// <summary>
		/// Write-only. Splits a comma-separated list of template names into m_TemplatesInList. A
		/// null or empty value leaves the list empty, which the fill loops treat as no filter.
		/// Names are kept exactly as split, without trimming, and later matched exactly against
		/// template names.
		/// </summary>
		public string TemplatesInList 
		{ 
			set { 
				hasChangedTemplatesInList = true;
				m_TemplatesInList.Clear();
				if (!String.IsNullOrEmpty(value))
				{
					string[] temp = value.Split(',');
					int numTemplatesInList = 0;
					if (temp != null)
						numTemplatesInList = temp.Length;

					for (int i = 0; i < numTemplatesInList; ++i) {
						m_TemplatesInList.Add(temp[i]);
					}
				}
				m_TemplatesInList.TrimToSize();
			} 
		}
        #endregion

        /// <summary>
        /// Parses the list the same way as the setter, then clears the change flags so these
        /// initial values are applied by OnLoad on the first request instead of by OnPreRender.
        /// </summary>
        internal SearchElementField(SearchForm MyForm, string TemplateDisplayed, string TemplatesInList, bool ShowTemplateDropDown) : base(MyForm)
		{
			m_ShowTemplateDropDown = ShowTemplateDropDown;
			m_TemplateDisplayed = TemplateDisplayed;
			m_TemplatesInList = new ArrayList();
            if (TemplatesInList != null)
            {
                string[] temp = TemplatesInList.Split(',');
                int numTemplatesInList = 0;
                if (temp != null)
                    numTemplatesInList = temp.Length;

                for (int i = 0; i < numTemplatesInList; ++i)
                {
                    m_TemplatesInList.Add(temp[i]);
                }
            }
            m_TemplatesInList.TrimToSize();

			hasChangedShowTemplateDropDown = false;
			hasChangedTemplateDisplayed = false;
			hasChangedTemplatesInList = false;
		}

		#region Controls
		private HtmlGenericControl m_FieldDiv;
		private LiteralControl m_TemplateText;
		private DropDownList m_TemplateName;
		#endregion


		#region Custom Properties

		/// <summary>
		/// Gets the Template ID that is selected by the user.
		/// </summary>
		internal int TemplateID
		{
			get
			{
				EnsureChildControls();
				// The "no template" item has the value "0", so that choice yields 0 here.
				return Convert.ToInt32(m_TemplateName.SelectedValue);
			}
		}
		#endregion

		private int FieldCount
		{
			get
			{
				// LoadViewState checks that the entry exists before reading this, since unboxing a
				// missing entry to int would throw.
				return (int) this.ViewState["FieldCount"];
			}
			set 
			{
				this.ViewState["FieldCount"] = value;
			}
		}


		#region Inherited members
		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);

			// Visibility is only touched when ShowTemplateDropDown was set after construction;
			// otherwise OnLoad's hiding of the drop-down stands.
			if (hasChangedShowTemplateDropDown)
			{
				m_TemplateText.Visible = ShowTemplateDropDown;
				m_TemplateName.Visible = ShowTemplateDropDown;
			}

			// The template list can only be rebuilt with a live connection; without one the
			// existing items are kept.
			if (hasChangedTemplatesInList && m_SearchForm.Connection != null) {
				try 
				{
					bool hasTemplatesDefined = m_TemplatesInList.Count > 0;

					// An empty template list leaves the drop-down untouched, so the check inside
					// the loop always passes here. As in OnLoad, the "no template" item is
					// re-added at index 0.
					if (hasTemplatesDefined) 
					{
						m_TemplateName.Items.Clear();
						m_TemplateName.Items.Add( new ListItem( m_strings.GetString("STR_NO_TEMPLATE_ASSIGNED"), "0"));
						m_SearchForm.Connection.FieldCache.ResetTemplates();
						List<WLTemplateInfo> allTemplates = m_SearchForm.Connection.FieldCache.GetAllTemplates(m_SearchForm.Connection.Session);
					    
						foreach (WLTemplateInfo templateInfo in allTemplates) 
						{
							if (!hasTemplatesDefined || m_TemplatesInList.Contains(templateInfo.name))
								m_TemplateName.Items.Add(new ListItem( templateInfo.name, Convert.ToString(templateInfo.id)));
                        }
				    }
				}
				catch (Exception exception)
				{
					// Failures are shown to the user as a script alert carrying the JS-escaped
					// message and are also logged as critical.
					this.Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + exception.Message.JSEscape() + "\");</script>")) ;
					WLConfigUtility.Logger.WriteLogEntry(exception, WLLogLevel.Critical);
				}
			}

			// A named template is selected by its display text, and its fields are rebuilt only
			// when that text is found. With no name, index 1 is chosen, the first real template
			// after the "no template" item. For example, items [No template, Invoice, Letter]
			// select Invoice.
			if (hasChangedTemplateDisplayed || hasChangedTemplatesInList)
			{
				if (!String.IsNullOrEmpty(m_TemplateDisplayed))
				{
					ListItem item = m_TemplateName.Items.FindByText(m_TemplateDisplayed);
					if (item != null)
					{
						m_TemplateName.SelectedValue = item.Value;
						m_TemplateName_SelectedIndexChanged(null, null);
					}
				}
				else
				{
					if (m_TemplateName.Items.Count > 1)
					{
						m_TemplateName.SelectedIndex = 1;
						m_TemplateName_SelectedIndexChanged(null, null);
					}
				}
			}

			// Clearing the flags makes each property change apply only once, on the render that
			// follows it.
			hasChangedShowTemplateDropDown = false;
			hasChangedTemplateDisplayed = false;
			hasChangedTemplatesInList = false;
		}

		/// <summary>
		/// Instantiates controls required for the Search Element to function properly.
		/// </summary>
		protected override void CreateChildControls()
		{
			// Every child later added to m_FieldDiv is cast to FieldInput by the handlers and by
			// GetSearchCommand, so m_FieldDiv must hold only FieldInput controls.
			base.CreateChildControls();

			m_TemplateText = new LiteralControl();
			m_TemplateName = new DropDownList();
			m_TemplateName.Attributes["class"] = "SearchElementDropDown";			
			m_TemplateName.SelectedIndexChanged += new System.EventHandler(m_TemplateName_SelectedIndexChanged);
			Wcag.Fix(m_TemplateName);
			m_FieldDiv = new HtmlGenericControl("div");

			CriteriaDiv.Controls.Add(m_TemplateText);
			CriteriaDiv.Controls.Add(m_TemplateName);
			CriteriaDiv.Controls.Add(m_FieldDiv);
		}

		/// <summary>
		/// Recreates one empty FieldInput per stored FieldCount so that the inputs exist again on
		/// postback. Only inputs recreated here receive the select-change handler; inputs made by
		/// ChangeOrAddControl get it on the next postback.
		/// </summary>
		protected override void LoadViewState(object savedState)
		{
			base.LoadViewState(savedState);
			this.EnsureChildControls();

			if (this.ViewState["FieldCount"] == null)
				return;

			for(int index = 0; index < this.FieldCount; ++index)
			{
				FieldInput currentInput = new FieldInput();
				m_FieldDiv.Controls.Add(currentInput); 

				currentInput.SelectValueChanged += GetFieldInputSelectValueChanged(index);
			}
		}

		private EventHandler GetFieldInputSelectValueChanged(int index)
		{
			// When a parent input changes, this handler reloads the selected template and collects
			// the first value of every input under its field name. For each rule that lists the
			// changed field as a parent, it reruns the rule and replaces the option list of every
			// input bound to the rule's target field.
			return new EventHandler((sender, args) =>
			{
				FieldInput changedBox = (FieldInput) sender;

				//determine which field was changed
				TemplateInfo template = Obnevio.RepositoryAccess.Template.GetInfo(Convert.ToInt32(m_TemplateName.SelectedValue), (m_SearchForm.Connection.Session));
				int changedFieldId = changedBox.FieldID;

				//collect the current field values
				var fieldData = new FieldValueCollection();
				// The loop reads template.FieldCount inputs by position, which relies on
				// m_FieldDiv holding exactly one input per template field.
				for (var field = 0; field < template.FieldCount; field++)
				{
					// Each input is keyed by its own field name, since the display order puts
					// group members together and may differ from the template order.
					var input = (FieldInput)m_FieldDiv.Controls[field];
					if (input.Value != null && input.Value.Count > 0)
						fieldData[input.Name] = input.Value[0];
				}

				var rules = template.GetFormLogicRules().Select(r => (FormLogicRuleInfo)r).ToArray();

				//read the changed field and set the appropriate fields to gather their options
				foreach (var rule in rules)
				{
					// A rule whose read throws is skipped, leaving its target input unchanged.
					if (rule.ParentFields.Contains(changedFieldId))
					{
						List<String> parentFieldValues;
						try
						{
							parentFieldValues = this.ReadRuleValues(rule, fieldData);
						}
						catch (Exception) { continue; }

						// The fallback order is the rule's own result, then every distinct value
						// of the rule's bound table, then a single empty string, so the target
						// always gets a non-empty list.
						ArrayList modifiedList = new ArrayList(parentFieldValues);
						if (modifiedList.Count == 0)
							modifiedList.AddRange(this.GetAllDynamicValuesByRule(rule));

						if (modifiedList.Count == 0)
						{
							modifiedList.Add("");
						}

						for (int fieldIndex = 0; fieldIndex < this.FieldCount; ++fieldIndex)
						{
							FieldInput boundInput = (FieldInput)m_FieldDiv.Controls[fieldIndex];
							if (boundInput.FieldID == rule.FieldId)
							{
								boundInput.List = modifiedList;
								// Reset the options at this point or it will use the value from SelectedIndex
								boundInput.ResetOptions();
							}
						}
					}
				}
			});
		}

		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			// The drop-down is filled only on the first request; on postback this method does not
			// refill it. The "no template" item with value "0" always goes first, at index 0.
			if (!Page.IsPostBack)
			{
				m_TemplateName.Items.Add( new ListItem( m_strings.GetString("STR_NO_TEMPLATE_ASSIGNED"), "0"));

				if ( m_SearchForm.Connection != null ) 
				{
					try 
					{
						bool hasTemplatesDefined = m_TemplatesInList.Count > 0;

						// The same fill, selection and error handling as in OnPreRender. Here,
						// though, an empty template list means every template is added.
						m_SearchForm.Connection.FieldCache.ResetTemplates();
						List<WLTemplateInfo> allTemplates = m_SearchForm.Connection.FieldCache.GetAllTemplates(m_SearchForm.Connection.Session);
					    
						foreach (WLTemplateInfo templateInfo in allTemplates)
						{
							if (!hasTemplatesDefined || m_TemplatesInList.Contains(templateInfo.name))
								m_TemplateName.Items.Add(new ListItem( templateInfo.name, Convert.ToString(templateInfo.id)));
                        }

						if (m_TemplateDisplayed != null && m_TemplateDisplayed.Length > 0)
						{
							ListItem item = m_TemplateName.Items.FindByText(m_TemplateDisplayed);
							if (item != null)
							{
								m_TemplateName.SelectedValue = item.Value;
								m_TemplateName_SelectedIndexChanged(null, null);
							}
						}
						else
						{
							if (m_TemplateName.Items.Count > 1)
							{
								m_TemplateName.SelectedIndex = 1;
								m_TemplateName_SelectedIndexChanged(null, null);
							}
						}
						
						if (!m_ShowTemplateDropDown) 
						{
							m_TemplateName.Visible = false;
						}
					}
					catch (ObnevioRepositoryException ex)
					{
						// A repository error that reports a lost connection is passed to the
						// form's disconnect handling before the alert and the log entry.
						if (ex.IsDisconnected())
						{
							m_SearchForm.OnDisconnected(new EventArgs());
						}

						this.Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + ex.Message.JSEscape() + "\");</script>")) ;
						WLConfigUtility.Logger.WriteLogEntry(ex, WLLogLevel.Critical);
					}
					catch (Exception exception)
					{
						this.Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + exception.Message.JSEscape() + "\");</script>")) ;
						WLConfigUtility.Logger.WriteLogEntry(exception, WLLogLevel.Critical);
					}
				}
			}
			
			if (m_ShowTemplateDropDown)
			{
				// The label text is set on every load while the drop-down is shown. Whether the
				// label is visible is changed only in OnPreRender.
				m_TemplateText.Text = m_strings.GetString("STR_TEMPLATE")  + "   ";
			}
		}

		internal override string HelpStringKey
		{
			get
			{
				return "STR_FIELD_SEARCH_HELP";
			}
		}

        internal override string TitleStringKey
		{
			get
			{
				return "STR_TEMPLATE";
			}
		}

		internal override string HelpButtonDescriptionKey 
		{
			get 
			{
                return "STR_TEMPLATE_SEARCH_HELP_BUTTON_DESCRIPTION";
			}
		}

		internal override string CloseButtonDescriptionKey 
		{
			get 
			{
				return "STR_TEMPLATE_SEARCH_CLOSE_BUTTON_DESCRIPTION";
			}
		}

		internal override SearchType Type
		{
			// Returns the static StorageKey, so the same key is also available without an
			// instance.
			get { return StorageKey; }
		}

		internal static SearchType StorageKey
		{
			get { return SearchType.FieldSearch; }
		}

		/// <summary>
		/// Formats the "too few fields" message with the required count and an "s" suffix when it
		/// is above 1. The count is min(configured minimum, template field count), or 0 with no
		/// template. For example, a minimum of 3 with a 2-field template gives "2" and "s".
		/// </summary>
		public string AllowRunErrMsg
		{
			get
			{
				WLConfigUtility.WLVirtualDirectory WebLink;
				WLConfigUtility.WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_SearchForm.Connection.Name))
					.TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out WebLink);

				int FieldsInTemplate = 0;
				int MinFieldRequired = 0;

				if (m_TemplateName.SelectedValue != "0" && m_TemplateName.SelectedValue != "" )
				{
					TemplateInfo template = Template.GetInfo(Convert.ToInt32(m_TemplateName.SelectedValue), (m_SearchForm.Connection.Session));
					FieldsInTemplate = template.FieldCount;
					MinFieldRequired = Math.Min(WebLink.MinFieldsInTemplateSearch, FieldsInTemplate);
				}
				
				return String.Format(m_strings.GetString("STR_MIN_FIELDS_TEMPLATE_SEARCH_ERR_FORMATTER"), MinFieldRequired.ToString(), MinFieldRequired > 1 ? "s" : "");			
			}
		}

		/// <summary>
		/// With no template selected the search is allowed. Otherwise an input counts as used when
		/// it has at least one value. For example, a minimum of 2, a 5-field template and 1 filled
		/// input give min(2,5)=2, and 1 &gt;= 2 is false.
		/// </summary>
		public bool AllowRunSearch()
		{
			if (m_TemplateName.SelectedValue == "0" || m_TemplateName.SelectedValue == "")
			{
				//No template selected, can't run search anyway
				return true;
			}

			WLConfigUtility.WLVirtualDirectory WebLink;
			WLConfigUtility.WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_SearchForm.Connection.Name))
				.TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out WebLink);

			//Calculate number of field used
			int FieldsUsed = 0;
			foreach(FieldInput input in m_FieldDiv.Controls)
			{
				ArrayList values = input.Value;
				if (values.Count > 0) FieldsUsed++;
			}
		    TemplateInfo template = Template.GetInfo(Convert.ToInt32(m_TemplateName.SelectedValue), (m_SearchForm.Connection.Session));
		    int FieldsInTemplate = template.FieldCount;
			int MinFieldRequired = Math.Min(WebLink.MinFieldsInTemplateSearch, FieldsInTemplate);
			return FieldsUsed >= MinFieldRequired;
		}

		internal override string GetSearchCommand()
		{
			// With no template the command is "{LF:TemplateID=0}". Otherwise it is
			// "{[TemplateName]:" followed by comma-terminated field expressions, and the last
			// character is then replaced by "}". With no filled inputs, that removes the colon,
			// giving "{[TemplateName]}".
			string strMyCmd = "";

			if (m_TemplateName.SelectedValue == "0" || m_TemplateName.SelectedValue == "")
			{
				strMyCmd = "{LF:TemplateID=0}";
			}
			else
			{
				strMyCmd = "{" + "[" + m_TemplateName.SelectedItem.Text + "]" + ":";
				// Indexed by group id, so the array is sized by the largest group id shown.
				int[] groupMembers = new int[m_FieldDiv.Controls.Cast<FieldInput>().Select(i => i.FieldGroupId).DefaultIfEmpty(0).Max() + 1];
				int groups = 0;

				// The first pass counts filled inputs per group id. groups counts the groups that
				// have at least one filled member.
				foreach(FieldInput input in m_FieldDiv.Controls)
				{
					ArrayList values = input.Value;
					if(values.Count >= 1 && input.FieldGroupId > 0)
					{
						groupMembers[input.FieldGroupId]++;
						// For the first occurance of every group
						if(groupMembers[input.FieldGroupId] == 1)
							groups ++;
					}
				}
				int currentGroup = 0;
				int currentIndex = 0;
				// currentIndex increases each time a new group id begins. This numbering relies on
				// members of a group being adjacent in m_FieldDiv, which the template change
				// handler guarantees.
				foreach(FieldInput input in m_FieldDiv.Controls)
				{
					ArrayList values = input.Value;
					if(values.Count >= 1)
					{
						string markup = "";
						// Group markup is added only for groups with two or more filled members.
						// For example, group 3 with two filled members and group 5 with one give
						// groups=2, so group 3's members get "(r1)" and group 5's member gets
						// none.
						if(input.FieldGroupId > 0 && groupMembers[input.FieldGroupId] >= 2)
						{
							if(input.FieldGroupId != currentGroup)
							{
								currentIndex ++;
							}
							if(groups == 1) // There is only one group in this search
							{
								markup = "(r)";
							}
							else
							{
								markup = "(r" + currentIndex.ToString() + ")";
							}
							currentGroup = input.FieldGroupId;
						}
						// Double quotes in field names are doubled inside the brackets.
						string fieldExpression = "[" + (input.Name.Replace("\"", "\"\"")) + "]";
						if(values.Count == 1)
						{
							// A single value on an indexed field outside any marked group uses
							// "~=" and turns double quotes into single quotes. Otherwise "=" is
							// used and quotes are doubled. For example, field F with value a"b,
							// not indexed, gives [F]="a""b",.
							if (input.Indexed && string.IsNullOrEmpty(markup))
							{
								strMyCmd = strMyCmd + fieldExpression + "~=\"" + ((string)values[0]).Replace("\"", "'") + "\",";
							}
							else
							{
								strMyCmd = strMyCmd + fieldExpression + markup + "=\"" + ((string)values[0]).Replace("\"", "\"\"") + "\",";
							}
						}
						else if(values.Count == 2)
						{
							// Two values are passed to FormDateQuery as a pair. Inputs with more
							// than two values add nothing.
							strMyCmd = strMyCmd + FormDateQuery(fieldExpression + markup, (string) values[0], (string) values[1]) + ",";
						}
					}
				}

				strMyCmd = strMyCmd.Substring(0, strMyCmd.Length - 1) + "}";
			}
			return strMyCmd;
		}
		#endregion
		
		/// <summary>
		/// A value of "0" or "" sets FieldCount to 0, and the loop at the end removes every input.
		/// </summary>
		private void m_TemplateName_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			EnsureChildControls();
			
			if (m_TemplateName.SelectedValue == "0" || m_TemplateName.SelectedValue == "")
			{
				this.FieldCount = 0;
			}
			else
			{
				TemplateInfo template = Obnevio.RepositoryAccess.Template.GetInfo(Convert.ToInt32(m_TemplateName.SelectedValue), (m_SearchForm.Connection.Session));
				this.FieldCount = template.FieldCount;

				// Fields that act as a parent in any rule get AutoPostBack, so changing them posts
				// back to refill their dependents.
				List<int> parentIds = this.GetFFParentIds(template);
				// fieldOrGroups is a list containing all the fields that are need to be displayed
				// This will contain both grouped and ungrouped fields
				List<FieldOrGroup> fieldOrGroups = new List<FieldOrGroup>();
				for(int index = 0; index < this.FieldCount; ++index)
				{
					Obnevio.RepositoryAccess.FieldInfo fieldInfo = template.Fields[index];
					// Ungrouped fields each get their own entry, and a grouped field joins the
					// entry created by its group's first member. For example, the template order
					// A(0), B(2), C(0), D(2) is displayed as A, B, D, C.
					int groupId = (template.GetFieldGroupId(fieldInfo.Name));

					if(groupId == 0)
					{
						fieldOrGroups.Add(new FieldOrGroup(fieldInfo));
					}
					else
					{
						// Search whether the field group has already been added
						bool groupExists = false;
						for(int j = 0; j < fieldOrGroups.Count; j ++)
						{
							if (fieldOrGroups[j].groupId == groupId)
							{
								fieldOrGroups[j].fieldGroupFields.Add(fieldInfo);
								groupExists = true;
								break;
							}
						}
						if(groupExists == false)
						{
							fieldOrGroups.Add(new FieldOrGroup(groupId, fieldInfo));
						}
					}
				}
				// Add all the required fields
				int fieldIndex = 0;
				foreach(FieldOrGroup currentFieldOrGroup in fieldOrGroups)
				{
					if(currentFieldOrGroup.groupId == 0) // Regular ungrouped field
					{
						// fieldIndex is used for the controls die to reuse of existing controls
						ChangeOrAddControl(fieldIndex, currentFieldOrGroup.field, "FieldInput", 0, template, parentIds);
						fieldIndex ++;
					}
					else // Multi field or Multi valued element
					{
						// A group's first and last members get extra CSS classes. A group of one
						// gets both.
						for(int j = 0; j < currentFieldOrGroup.fieldGroupFields.Count; j ++)
						{
							string classToUse = "FieldInput MultiValue";
							if(j == 0)
							{
								classToUse += " MultiValueFirst";
							}
							if(j == currentFieldOrGroup.fieldGroupFields.Count - 1)
							{
								classToUse += " MultiValueLast";
							}
							ChangeOrAddControl(fieldIndex, currentFieldOrGroup.fieldGroupFields[j], classToUse, currentFieldOrGroup.groupId, template, parentIds);
							fieldIndex ++;
						}
					}
				}
			}
			// remove extra controls
			while(m_FieldDiv.Controls.Count > this.FieldCount)
				m_FieldDiv.Controls.RemoveAt(m_FieldDiv.Controls.Count - 1);
		}

		/// <summary>
		/// This method either changes the control or adds a new one
		/// The intention is to reuse controls in order to save time during processing
		/// </summary>
		private void ChangeOrAddControl(int idx, FieldInfo fieldInfo, string fieldInputClass, int fieldGroupId, TemplateInfo selectedTemplate, List<int> parentIds)
		{
			// Indexes arrive in order 0, 1, 2 and so on, so a new input is appended exactly when
			// idx equals the current count. Otherwise the input at idx is reconfigured in place.
			FieldInput currentInput;
			// Create a new control is needed
			if(m_FieldDiv.Controls.Count <= idx)
			{
				currentInput = new FieldInput();
				m_FieldDiv.Controls.Add(currentInput); 
			}
			else // update an existing control if possible
			{
				currentInput = ((FieldInput) this.m_FieldDiv.Controls[idx]);
			}

			if (parentIds.Contains(fieldInfo.Id))
			{
				currentInput.AutoPostBack = true;
			}
			else
			{
				currentInput.AutoPostBack = false;
			}
			//get the field's default options
			ArrayList options = new ArrayList();
			foreach (String value in fieldInfo.GetItemList())
			{
				options.Add(value);
			}
			// Options come from the field's own item list. Only when that list is empty are they
			// taken from form logic rules that target the field.
			if (options.Count == 0)
				this.GetFormFieldOptions(selectedTemplate, fieldInfo.Id, options);

			currentInput.List = options;
			currentInput.Name = fieldInfo.Name;
			currentInput.Type = fieldInfo.FieldType;
			currentInput.FieldID = fieldInfo.Id;
			currentInput.Indexed = fieldInfo.IsIndexed;
			currentInput.FieldGroupId = fieldGroupId;
			currentInput.CssClass = fieldInputClass;
			currentInput.Show(true);
		}

		/// <summary>
		/// Collects the parent field ids of every rule. Duplicates are kept, since callers only use
		/// Contains.
		/// </summary>
		private List<int> GetFFParentIds(TemplateInfo selectedTemplate)
		{
			List<int> parentFieldIDs = new List<int>();

			FormLogicRuleInfo[] rules = selectedTemplate.GetFormLogicRules().Select(r => (FormLogicRuleInfo)r).ToArray();
			for (int i = 0, count = rules.Length; i < count; i++)
			{
				FormLogicRuleInfo rule = rules[i];

				foreach (int fieldId in rule.ParentFields)
				{
					parentFieldIDs.Add(fieldId);
				}
			}

			return parentFieldIDs;
		}

		
		private List<string> ReadRuleValues(FormLogicRuleInfo rule, FieldValueCollection fieldData)
		{
			List<String> fieldValues = new List<String>();

			// Simple rules are read with the field data alone. Other rules also receive retLimit
			// by reference.
			int retLimit = 1;
			try
			{
                using (LfDataReader fieldsReader = rule.IsSimple ? rule.GetDataReader(fieldData) : rule.GetDataReader(fieldData, ref retLimit))
				{
					// At most DynamicFieldLimit rows are read, each from the first column. If the
					// limit is left at 0, nothing is read.
					for (long currentLocation = 0; currentLocation < DynamicFieldLimit && fieldsReader.Read() == true; ++currentLocation)
					{
						fieldValues.Add(fieldsReader.GetString(0));
					}
				}
			}
			catch (Exception)
			{ }
			
			return fieldValues;
		}
		
		/// <summary>
		/// This method returns the correct options for the dropdown regardless if the field is in a templete that uses formfieldlogic
		/// </summary>
		private void GetFormFieldOptions(TemplateInfo selectedTemplate, int fieldId, ArrayList dropDownOptions)
		{
			// The data used to evaluate the rules is each field's default value, keyed by field
			// name.
			FieldValueCollection data = new FieldValueCollection();

			foreach (FieldInfo entryField in selectedTemplate.Fields)
			{
				Object defaultValue = entryField.DefaultValue;
				data[entryField.Name] = defaultValue;
			}

			FormLogicRuleInfo[] rules = selectedTemplate.GetFormLogicRules().Select(r => (FormLogicRuleInfo)r).ToArray();
			for (int i = 0, count = rules.Length; i < count; i++)
			{
				FormLogicRuleInfo rule = rules[i];

				if (fieldId == rule.FieldId)
				{
					List<String> ruleOptions;
					try
					{
						ruleOptions = this.ReadRuleValues(rule, data);
					}
					catch (Exception)
					{ continue; }
					dropDownOptions.AddRange(ruleOptions);
					
					//the rule gave out nothing, try to get all values
					if (dropDownOptions.Count == 0)
						dropDownOptions.AddRange(GetAllDynamicValuesByRule(rule));
					
					//nothing in the list, add a dummy in there to avoid presenting a free-hand box rather than a drop-down.
					if (dropDownOptions.Count == 0)
					{
						dropDownOptions.Add("");
					}
				}
			}
		}

		private List<string> GetAllDynamicValuesByRule(FormLogicRuleInfo rule)
		{
			List<String> uniqueList = new List<String>();

			string tableName = Obnevio.RepositoryAccess.Data.LfExternalTable.GetInfo(rule.BoundTable, (m_SearchForm.Connection.Session)).ObnevioName;
			string columnBind = rule.BoundColumn;
			string orderBy = rule.SortColumn;
			Obnevio.RepositoryAccess.SortDirection direction = rule.SortDirection;

			//query the table to fetch the list and add them up
			string queryString = String.Format("SELECT DISTINCT \"{0}\" from LFE.\"{1}\"", (columnBind ?? "").Replace("\"", "\"\""), (tableName ?? "").Replace("\"", "\"\""));
			orderBy = (orderBy ?? "").Replace("\"", "\"\"");
			if (!String.IsNullOrEmpty(orderBy))
				queryString += String.Format(" ORDER BY \"{0}\"", orderBy);

			if (direction == Obnevio.RepositoryAccess.SortDirection.Descending)
				queryString += " DESC";

			using (var conn = new LfConnection((m_SearchForm.Connection.Session)))
			{
				var command = new LfCommand(queryString, conn);

				using (LfDataReader valuesReader = command.ExecuteReader())
				{
					int entriesFetched = 0;
					// Null values are skipped without counting toward DynamicFieldLimit. Kept
					// values lose their trailing whitespace.
					while (valuesReader.Read() && entriesFetched < DynamicFieldLimit)
					{
						if (valuesReader != null && !valuesReader.IsDBNull(0))
						{
							string item = valuesReader.GetString(0);
							uniqueList.Add(item.TrimEnd());
							entriesFetched++;
						}
					}
				}
			}

			return uniqueList;
		}

		internal override void Reset()
		{
			EnsureChildControls();
			// Selecting "0" and rerunning the change handler sets FieldCount to 0 and removes
			// every field input.
			m_TemplateName.SelectedValue = "0";
			m_TemplateName_SelectedIndexChanged(null, null);
		}
    }
}
