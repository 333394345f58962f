using System;
using System.Collections;
using System.ComponentModel;
using System.IO;
using System.Resources;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Collections.Generic;
using WebLinkCommon;
using Util;

[assembly: System.Security.AllowPartiallyTrustedCallers]
[assembly: System.Web.UI.WebResource("WebLinkControls.javascript.resources.jQuery.res.js", "application/x-javascript")]
[assembly: System.Web.UI.WebResource("WebLinkControls.javascript.resources.tether.res.js", "application/x-javascript")]
[assembly: System.Web.UI.WebResource("WebLinkControls.javascript.resources.bootstrap.res.js", "application/x-javascript")]
[assembly: System.Web.UI.WebResource("WebLinkControls.javascript.resources.PageDisplay8.res.js", "application/x-javascript")]
[assembly: System.Web.UI.WebResource("WebLinkControls.javascript.resources.PdfDialog8.res.js", "application/x-javascript")]
[assembly: System.Web.UI.WebResource("WebLinkControls.javascript.resources.MediaDisplay.res.js", "application/x-javascript")]
namespace WebLinkControls
{
	/// <summary>
	/// Displays the field values for a specific document
	/// </summary>
	[ToolboxData("<{0}:FieldDisplay runat=server></{0}:FieldDisplay>"),
	Designer(typeof(FieldDisplayDesigner))]
	public sealed class FieldDisplay : DocumentDisplay
	{
		private Internationalizer m_strings;
		private LiteralControl m_TemplateNameText;
		private LiteralControl m_TemplateNameLabelText;
		private HtmlGenericControl m_FieldDiv;
		private HtmlGenericControl m_TemplateNameDiv;
		private bool m_bUsingHijri;

		/// <summary>
		/// Initialize the FieldDisplay control.
		/// </summary>
		public FieldDisplay()
		{
			m_strings = new Internationalizer();
		}

		/// <summary>
		/// Sets up the container for the output of this control
		/// </summary>
		protected override void CreateChildControls()
		{
			base.CreateChildControls();
			m_TemplateNameDiv = new HtmlGenericControl("div");
			m_TemplateNameDiv.Attributes["class"] = "FieldDisplayTemplateName";
			m_FieldDiv = new HtmlGenericControl("div");
			m_TemplateNameText = new LiteralControl();
			m_TemplateNameLabelText = new LiteralControl();

			m_TemplateNameDiv.Controls.Add(m_TemplateNameLabelText);
			m_TemplateNameDiv.Controls.Add(m_TemplateNameText);
			this.DisplayDiv.Controls.Add(m_TemplateNameDiv);
			this.DisplayDiv.Controls.Add(m_FieldDiv);
		}

		/// <summary>
		/// Occurs when the server control is loaded into the object's Page property.
		/// Loads the strings and ensures the control tree is populated
		/// </summary>
		/// <param name="e"></param>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			m_strings.LoadStrings();
			EnsureChildControls();
			m_bUsingHijri = Util.Hijri.UsingHijri(this.Page);
			m_TemplateNameLabelText.Text = m_strings.GetString("STR_TEMPLATE") + ": ";
		}

		/// <summary>
		/// Sets the document to be used by the control
		/// </summary>
		/// <param name="SourceDocument">The document whose field values will be displayed by this control</param>
		/// <param name="SourcePages"></param>
		public override void SetDocument(Obnevio.RepositoryAccess.DocumentInfo SourceDocument, DocumentPageCache SourcePages)
		{
			try
			{
				EnsureChildControls();
				// Clearing first means a second SetDocument call on the same request replaces the
				// rendered fields instead of appending a second set after them.
				m_FieldDiv.Controls.Clear();

				// display template fields
				Obnevio.RepositoryAccess.FieldValueCollection Fields = SourceDocument.GetFieldValues();
				Obnevio.RepositoryAccess.TemplateInfo availableTemplate = MetadataUtility.GetTemplateByEntryID(Connection.Session, SourceDocument.Id, Connection);

				if (availableTemplate != null)
				{
					TemplateName = availableTemplate.Name;
					foreach (Obnevio.RepositoryAccess.FieldInfo ViewerField in availableTemplate.Fields)
					{
						object rawFieldValue;
						//Find if the raw value is in fieldValues
						if (Fields.TryGetValue(ViewerField.Name, out rawFieldValue))
						{
							string strFieldValue = Util.FieldValueHelper.GetFieldAsString(ViewerField, rawFieldValue, m_bUsingHijri);
							AddField(ViewerField.Name, strFieldValue);

						}
					}
				}

				// display supplemental fields
				FieldCount = Fields.Count;
				foreach (KeyValuePair<string, object> Entry in Fields)
				{
					string FieldName = Entry.Key;
					bool IsSupplemental;
					// Only the supplemental flag is used here; the returned position is ignored,
					// and template fields were already shown by the loop above.
					Fields.PositionOfField(FieldName, out IsSupplemental);
					if (IsSupplemental)
					{
						Obnevio.RepositoryAccess.FieldInfo SourceField = Connection.FieldCache.RetrieveTemplateField(Connection.Session, FieldName);
						string FieldValue = Util.FieldValueHelper.GetFieldAsString(SourceField, Entry.Value, m_bUsingHijri);
						AddField(SourceField.Name, FieldValue);
					}
				}
			}
			catch (Obnevio.RepositoryAccess.ObnevioRepositoryException lfe)
			{
				if (LFError.IsDisconnected(lfe))
					OnDisconnected(new EventArgs());
				// The message is escaped for a JavaScript string literal, and a failure shows as a
				// browser alert rather than an error page.
				Controls.Add(new LiteralControl("<script language=javascript>alert('" + lfe.Message.JSEscape() + "');</script>"));
				WLConfigUtility.Logger.WriteLogEntry(lfe, WLConfigUtility.WLLogLevel.Error);
			}
			catch (Exception ex)
			{
				Controls.Add(new LiteralControl("<script language=javascript>alert('" + ex.Message.JSEscape() + "');</script>"));
				WLConfigUtility.Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.Error);
			}

		}

		/// <summary>
		/// A null value yields an empty string, strings and decimals pass through, DateTime becomes
		/// sortable text, and any other type returns null.
		/// </summary>
		private static string GetFieldAsString(object val)
		{
			if (val == null)
			{
				return "";
			}
			else if (val is String)
			{
				return ((String)val);
			}
			else if (val is DateTime)
			{
				// we want unspecified so that the string does not have any TZ at the end.
				DateTime dtTime = (DateTime)val;

				// Marking the kind Unspecified keeps "s" output free of a zone suffix, e.g.
				// "2008-10-30T15:06:12".
				dtTime = DateTime.SpecifyKind(dtTime, DateTimeKind.Unspecified);

				return dtTime.ToString("s");
				// ToString("s") gives standard sortable date-time pattern (based on ISO 8601) using local time zone e.g. "2008-10-30T15:06:12"
			}
			else if (val is decimal)
			{
				return (val.ToString());
			}
			else
			{
				return (null);
			}
		}

		#region methods to modify the DOM tree to show each Field
		/// <summary>
		/// Creats and attaches the DOM nodes to display the name and value of a field
		/// </summary>
		/// <param name="Name">The name of the field</param>
		/// <param name="Value">The value of the field</param>
		private void AddField(string Name, string Value)
		{
			HtmlGenericControl FieldNameDiv = new HtmlGenericControl("div");
			FieldNameDiv.Attributes["class"] = "FieldDisplayName";
			HtmlGenericControl FieldValueDiv = new HtmlGenericControl("div");
			FieldValueDiv.Attributes["class"] = "FieldDisplayValue";
			m_FieldDiv.Controls.Add(FieldNameDiv);
			m_FieldDiv.Controls.Add(FieldValueDiv);
			// When LoadViewState calls this with nulls, the name div stays empty and the value div
			// gets a non-breaking space so it still occupies its place.
			if (Name != null)
				FieldNameDiv.InnerText = Name;
			if (Value != null)
				FieldValueDiv.InnerText = Value;
			else
				FieldValueDiv.InnerHtml = "&nbsp;";
		}

		/// <summary>
		/// Loads the view state of the control.
		/// </summary>
		/// <param name="savedState"></param>
		/// <remarks>
		/// Recreate the minimal DOM necessary to reflect the latest state of this control 
		/// based on the saved view state.
		/// </remarks> 
		protected override void LoadViewState(object savedState)
		{
			base.LoadViewState(savedState);
			EnsureChildControls();

			// The tree must hold the same number of child controls as on the earlier request, so
			// placeholder pairs are added to match the saved FieldCount.
			for (int i = 0; i < FieldCount; ++i)
				AddField(null, null);
		}

		/// <summary>
		/// Build the final DOM so that it can be used to render.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);
			// This is set late so that a template name assigned during SetDocument, or one
			// restored from view state, is what renders.
			m_TemplateNameText.Text = TemplateName;
		}

		#endregion

		#region Properties
		/// <summary>
		/// Gets and sets the field count as stored in view state.
		/// </summary>
		private int FieldCount
		{
			get
			{
				if (ViewState["FieldCount"] == null)
					return 0;
				else
					return (int)ViewState["FieldCount"];
			}
			set { ViewState["FieldCount"] = value; }
		}

		/// <summary>
		/// Gets and sets the template name as stroed in view state.
		/// </summary>
		private string TemplateName
		{
			get
			{
				if (ViewState["TemplateName"] == null)
					return "";
				else
					return (string)ViewState["TemplateName"];
			}
			set { ViewState["TemplateName"] = value; }
		}
		#endregion

	}

	/// <summary>
	/// Provides design-time support for the FieldDisplay8
	/// </summary>
	public sealed class FieldDisplay8Designer : ScrollDesigner
	{
		/// <summary>
		/// Provide the FieldDisplay's HTML for Design view.
		/// </summary>
		/// <returns>HTML String</returns>
		public override string GetDesignTimeHtml()
		{
			// This is static sample markup for the designer only; the runtime markup comes from
			// the XSL transform.
			string Html = "<div class=\"Template\">" +
							"<div class=\"DocViewerSectionHeader\">Fields</div>" +
							"<div class=\"TemplateDisplayName\">Template : TemplateName</div>" +
							"<div class=\"TemplateFields\">" +
							"<div class=\"FieldDisplayName\">Field1</div>" +
							"<div class=\"FieldDisplayValue\">10/30/2008</div>" +
							"<div class=\"FieldDisplayName\">Field2</div>" +
							"<div class=\"FieldDisplayValue\">10/30/2008 3:06:12 PM</div>" +
							"<div class=\"FieldDisplayName\">Field3</div>" +
							"<div class=\"FieldDisplayValue\">Default Value</div>" +
							"</div>" +
							"<div class=\"SupplementalFields\">" +
							"<div class=\"SupplementalFieldsHeader\">Supplemental Fields</div>"+
							"<div class=\"FieldDisplayName\">MultiValueField</div>" +
							"<div class=\"FieldDisplayValue\">A</div>" +
							"<div class=\"FieldDisplayValue\">B</div>" +
							"<div class=\"FieldDisplayValue\">C</div>"+
							"<div class=\"FieldDisplayName\">MultiValueField</div>" +
							"<div class=\"FieldDisplayValue\">alpha</div>" +
							"</div>" +
							"</div>";
			return (this.RenderOpenTag() + Html + this.RenderCloseTag());
		}
	}

	/// <summary>
	/// Displays the field values for a specific document using the XSL
	/// </summary>
	[ToolboxData("<{0}:FieldDisplay8 runat=server></{0}:FieldDisplay8>"),
	Designer(typeof(FieldDisplay8Designer))]
	public sealed class FieldDisplay8 : DocumentDisplay
	{
		private Internationalizer m_strings;
		private bool m_bUsingHijri;
		private string m_innerHTML;
		private LiteralControl m_innerControl;
		private string m_xslFilePath;
		private System.Xml.XmlDocument m_xmlDoc;
		private string m_xslDefaultPath;

		/// <summary>
		/// Initialize the FieldDisplay8 control.
		/// </summary>
		public FieldDisplay8()
		{
			m_strings = new Internationalizer();
			m_xslDefaultPath = @".\xsl\fields.xsl";
			// Strings are loaded in the constructor because BuildXML reads translations during
			// SetDocument, which may run before OnLoad.
			m_strings.LoadStrings();
		}

		/// <summary>
		/// Gets and sets the file path for the xsl to use for the fields display control.
		/// </summary>
		public string XslFilePath
		{
			get { return m_xslFilePath; }
			set { m_xslFilePath = value; }
		}

		/// <summary>
		/// Sets up the container for the output of this control
		/// </summary>
		protected override void CreateChildControls()
		{
			base.CreateChildControls();

			// Build the innerHTML only here
			if (m_xmlDoc != null && !string.IsNullOrEmpty(XslFilePath))
				m_innerHTML = Transformation.XML2XML.xml2xml(m_xmlDoc, XslFilePath);

			m_innerControl = new LiteralControl(m_innerHTML);
			this.DisplayDiv.Controls.Add(m_innerControl);
		}

		/// <summary>
		/// Occurs when the server control is loaded into the object's Page property.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			m_bUsingHijri = Util.Hijri.UsingHijri(this.Page);
		}

		/// <summary>
		/// Sets the document to be used by the control
		/// </summary>
		/// <param name="SourceDocument">The document whose field values will be displayed by this control</param>
		/// <param name="SourcePages">The document pages</param>
		public override void SetDocument(Obnevio.RepositoryAccess.DocumentInfo SourceDocument, DocumentPageCache SourcePages)
		{
			try
			{
				// This is read again here because SetDocument may be called before OnLoad has set
				// the flag.
				m_bUsingHijri = Util.Hijri.UsingHijri(this.Page);

				// Need to set the innerHTML once to avoid multiple updates
				if (string.IsNullOrEmpty(m_xslFilePath))
					m_xslFilePath = Path.Combine(this.Page.Request.PhysicalApplicationPath, m_xslDefaultPath);
				// Once HTML has been produced, later calls return early and do not rebuild it, so
				// the first document set in this control's lifetime is the one that is shown.
				if (!string.IsNullOrEmpty(m_innerHTML))
					return;

				m_xmlDoc = BuildXML(SourceDocument);
				
				 // Build the innerHTML only here
				if (m_xmlDoc != null && !string.IsNullOrEmpty(XslFilePath))
					m_innerHTML = Transformation.XML2XML.xml2xml(m_xmlDoc, XslFilePath);

				// CreateChildControls repeats the transform when m_xmlDoc and XslFilePath are set,
				// so the document is transformed a second time here.
				EnsureChildControls();
			}
			catch (Obnevio.RepositoryAccess.ObnevioRepositoryException lfe)
			{
				if (LFError.IsDisconnected(lfe))
					OnDisconnected(new EventArgs());
				Controls.Add(new LiteralControl("<script language=javascript>alert('" + lfe.Message.JSEscape() + "');</script>"));
				WLConfigUtility.Logger.WriteLogEntry(lfe, WLConfigUtility.WLLogLevel.Error);
			}
			catch (Exception ex)
			{
				Controls.Add(new LiteralControl("<script language=javascript>alert('" + ex.Message.JSEscape() + "');</script>"));
				WLConfigUtility.Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.Error);
			}
		}

		private System.Xml.XmlDocument BuildXML(Obnevio.RepositoryAccess.DocumentInfo SourceDocument)
		{
			// Build the xml file
			Obnevio.RepositoryAccess.FieldValueCollection fields = SourceDocument.GetFieldValues();
			Obnevio.RepositoryAccess.TemplateInfo availableTemplate = MetadataUtility.GetTemplateByEntryID(Connection.Session, SourceDocument.Id, Connection);

			System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
			// "/" selects the document node, so the Fields element appended below becomes the root
			// element.
			System.Xml.XmlNode root = doc.SelectSingleNode("/");
			System.Xml.XPath.XPathNavigator nav = root.CreateNavigator();

			// Add root node which is the Fields node
			nav.AppendChild(XmlNodeHelper.CreateXmlNode("Fields", null, (string)null));
			System.Xml.XPath.XPathNodeIterator NavNodeOffset = nav.Select("/Fields");
			// A fresh iterator is positioned before its first match, so MoveNext must be called
			// before Current is valid.
			NavNodeOffset.MoveNext(); // Set the offset to the first result
			nav = NavNodeOffset.Current;

			// Whether links should be inserted in the display
			UserSettings Settings = Connection.SettingsCache.GetUserSettings(Connection);
			// The setting is read with a default of true, so links are inserted unless the user
			// has turned them off.
			nav.AppendChild(string.Format("<InsertLinks>{0}</InsertLinks>", UserSettings.
				GetBooleanValue(Settings["[WebLink]InsertLinks"], true)));

			#region translations

			Dictionary<string, string> translationsToLanguage = new Dictionary<string, string>();
			translationsToLanguage["FIELDS"] = m_strings.GetString("STR_FIELDS");
			translationsToLanguage["TEMPLATE"] = m_strings.GetString("STR_TEMPLATE");			
			translationsToLanguage["SUPPLEMENTAL_FIELDS"] = m_strings.GetString("STR_SUPPLEMENTAL_FIELDS");
			translationsToLanguage["NO_TEMPLATE_SELECTED"] = m_strings.GetString("STR_NO_TEMPLATE_ASSIGNED");
			translationsToLanguage["METADATA"] = m_strings.GetString("STR_METADATA");
			translationsToLanguage["NO_METADATA_ASSIGNED"] = m_strings.GetString("STR_NO_METADATA_ASSIGNED");
			// EntryProperty
			translationsToLanguage["ENTRY_PROPERTIES"] = m_strings.GetString("STR_ENTRY_PROPERTIES");
			translationsToLanguage["CREATION_DATE"] = m_strings.GetString("STR_CREATION_DATE");
			translationsToLanguage["LAST_MODIFIED"] = m_strings.GetString("STR_LAST_MODIFIED");
			translationsToLanguage["OWNER"] = m_strings.GetString("STR_OWNER");
			translationsToLanguage["CREATOR"] = m_strings.GetString("STR_CREATOR");
			translationsToLanguage["FULL_PATH"] = m_strings.GetString("STR_FULL_PATH");
			translationsToLanguage["GO_TO_PARENT"] = m_strings.GetString("STR_GO_TO_PARENT");
			translationsToLanguage["EXPAND"] = m_strings.GetString("STR_EXPAND");
			translationsToLanguage["COLLAPSE"] = m_strings.GetString("STR_COLLAPSE");
			nav.AppendChild(XmlNodeHelper.CreateTranslationsNode(translationsToLanguage));

			#endregion translations

			// If no metadata assigned, then this node will be empty and "no metadata assigned" will be rendered
			if (availableTemplate != null)
			{
				// We need int GroupId, string FieldName, List<string> Values, int MaxRows
				// group field, field, value
				Dictionary<int, List<KeyValuePair<string, List<string>>>> groupedfields = new Dictionary<int, List<KeyValuePair<string, List<string>>>>();
				// group field, max rows
				Dictionary<int, int> groupFieldToMaxRowsDictionary = new Dictionary<int, int>();

				// Append the TemplateName node
				nav.AppendChild(XmlNodeHelper.CreateXmlNode("TemplateName", null, availableTemplate.Name));
				TemplateName = availableTemplate.Name;

				// Build the Field nodes
				foreach (Obnevio.RepositoryAccess.FieldInfo field in availableTemplate.Fields)
				{
					object rawFieldValue;
					bool isSupplemental;
					// This position is needed both for the InTemplateIndex attribute and for
					// looking up the field's group id.
					int fieldIndex = fields.PositionOfField(field.Name, out isSupplemental);
					if (fields.TryGetValue(field.Name, out rawFieldValue))
					{
						Dictionary<string, string> attributes = new Dictionary<string, string>();
						attributes.Add("FieldName", field.Name.FixNeutralChars());
						attributes.Add("InTemplate", "true");
						attributes.Add("InTemplateIndex", fieldIndex.ToString());
						List<string> valueList = Util.FieldValueHelper.GetFieldAsStringList(field, rawFieldValue, m_bUsingHijri);

						int fieldGroupId = fields.GetFieldGroupId(fieldIndex);
						if (fieldGroupId == 0)
						{
							// Not a group-field (belongs to no fieldgroup)
							nav.AppendChild(XmlNodeHelper.CreateXmlNode("Field", attributes, valueList));
						}
						else
						{
							if (!groupFieldToMaxRowsDictionary.ContainsKey(fieldGroupId))
								groupFieldToMaxRowsDictionary[fieldGroupId] = 0;

							// Row numbers are 1-based; a single row 0 means the field has no rows
							List<int> rowNumbers = fields.GetFieldRowNumbers(field.Name);
							// A list holding only row 0 means the group field has no rows, so the
							// field is left out of the grouped output.
							if (rowNumbers != null && (rowNumbers.Count != 1 || rowNumbers[0] != 0))
							{
								foreach (int rowNumber in rowNumbers)
									groupFieldToMaxRowsDictionary[fieldGroupId] = Math.Max(groupFieldToMaxRowsDictionary[fieldGroupId], rowNumber);

								// The array length is the group's largest row number seen so far,
								// not this field's own row count. For example, if one field
								// reached row 3 and this field has rows 1 and 2, the array has
								// length 3 and the last slot stays empty.
								string[] rowValues = new string[groupFieldToMaxRowsDictionary[fieldGroupId]];
								for (int i = 0; i < rowValues.Length; ++i)
									rowValues[i] = string.Empty;

								for (int i = 0; i < rowNumbers.Count; ++i)
									rowValues[rowNumbers[i] - 1] = valueList.Count > i ? valueList[i] : string.Empty;

								List<KeyValuePair<string, List<string>>> groupEntries;
								if (groupedfields.TryGetValue(fieldGroupId, out groupEntries))
								{
									groupEntries.Add(new KeyValuePair<string, List<string>>(field.Name, new List<string>(rowValues)));
								}
								else
								{
									groupEntries = new List<KeyValuePair<string, List<string>>>();
									groupEntries.Add(new KeyValuePair<string, List<string>>(field.Name, new List<string>(rowValues)));
									groupedfields.Add(fieldGroupId, groupEntries);
								}
							}
						}
					}
				}

				// Attempt to group fields together if there are any grouped fields.
				if (groupedfields.Count > 0)
				{
					StringBuilder groupString = new StringBuilder();

					// Let us run through each defined key. 
					// Normally, these will have the same limit (e.g., 9, 10 or 2)
					// However, it is possible to have groups without one and groups with another defined limit.

					foreach (int groupID in groupedfields.Keys)
					{
						// An earlier field in the same group may have stored a shorter array,
						// because the maximum grows as later fields are scanned. Padding with ""
						// below covers that shorter array.
						int maxRows = groupFieldToMaxRowsDictionary[groupID];
						// We don't need to include empty field groups
						if (maxRows == 0)
							continue;

						// groupedField's key is the fieldname, and the value is a list of values.
						string[] groups = new string[maxRows];
						List<KeyValuePair<string, List<string>>> groupedField = groupedfields[groupID];

						// NOTES:
						// The child field should follow this structure: <Field FieldName="FieldName"><FieldValue>Value</FieldValue></Field>
						// Field groups have field definitions in their child fields, so we don't need to add that as an attribute
						// Outer loop iterates through group array and builds per-group strings (adds field data here)
						// Inner loop adds row field data to all strings in group string array

						groupString.Append("<FieldGroup>");

						foreach(KeyValuePair<string, List<string>> pair in groupedField)
						{
							for(int i = 0; i < groups.Length; ++i)
							{
								Dictionary<string, string> attributes = new Dictionary<string, string>();
								attributes.Add("FieldName", pair.Key);
								
								if (groups[i] == null) groups[i] = "";
								
								// Each row is built by concatenating one Field element per group
								// member, so every FieldGroupRow holds the whole row in template
								// field order.
								groups[i] += XmlNodeHelper.CreateXmlNode("Field", attributes, new List<string> { pair.Value.Count > i ? pair.Value[i] : "" });
							}
						}
						// next loop to append all rows into their own fieldgroups.
						foreach (string group_row in groups)
						{
							groupString.Append("<FieldGroupRow>");
							groupString.Append(group_row);
							groupString.Append("</FieldGroupRow>");
						}
						// append end of fieldgroup tag
						groupString.Append("</FieldGroup>");
					}
					// append to xml.
					nav.AppendChild(groupString.ToString());
				}
			 }	// end of if availableTemplate != null

			// Build the supplemental field nodes
			FieldCount = fields.Count;
			foreach (KeyValuePair<string, object> entry in fields)
			{
				string fieldName = entry.Key;
				bool isSupplemental;
				fields.PositionOfField(fieldName, out isSupplemental);
				if (isSupplemental)
				{
					Dictionary<string, string> attributes = new Dictionary<string, string>();
					attributes.Add("FieldName", fieldName.FixNeutralChars());
					attributes.Add("InTemplate", "false");
					// Supplemental fields are not part of the template, so they carry a fixed
					// index of 0.
					attributes.Add("InTemplateIndex", "0");
					Obnevio.RepositoryAccess.FieldInfo SourceField = Connection.FieldCache.RetrieveTemplateField(Connection.Session, fieldName);

					List<string> valueList = Util.FieldValueHelper.GetFieldAsStringList(SourceField, entry.Value, m_bUsingHijri);
					nav.AppendChild(XmlNodeHelper.CreateXmlNode("Field", attributes, valueList));
				}
			}

			#region build EntryProperty nodes
			AddEntryProperties(SourceDocument, nav);
			#endregion
			return doc;
		}

		private static string GetFieldObjectAsString(object val)
		{
			if (val == null)
			{
				return "";
			}
			else if (val is String)
			{
				return (String)val;
			}

			// Conversion of Obnevio's TimeOfDay
			if (val is Obnevio.RepositoryAccess.Common.TimeOfDay)
			{
				// Build a 1-1-1970 datetime conversion of the time
				val = ((Obnevio.RepositoryAccess.Common.TimeOfDay)val).ToDateTime(1970, 1, 1);
			}

			if (val is DateTime)
			{
				// we want unspecified so that the string does not have any TZ at the end.
				DateTime dtTime = (DateTime)val;

				dtTime = DateTime.SpecifyKind(dtTime, DateTimeKind.Unspecified);

				return dtTime.ToString("s");
				// ToString("s") gives standard sortable date-time pattern (ISO 8601) using local time zone e.g. "2008-10-30T15:06:12"
			}
			else if (val is Decimal)
			{
				
				return (val.ToString());
			}
			else
			{
				return (null);
			}
		}

		private static string GetDateTimeFormatString(Obnevio.RepositoryAccess.FieldType ft)
		{
			string retVal = string.Empty;
			switch (ft)
			{
				case Obnevio.RepositoryAccess.FieldType.Date:
					retVal = "{0:d}";
					break;
				case Obnevio.RepositoryAccess.FieldType.Time:
					retVal = "{0:T}";
					break;
				case Obnevio.RepositoryAccess.FieldType.DateTime:
				default:
					retVal = "{0:G}";
					break;
			}

			return retVal;
		}

		private void AddEntryProperties(Obnevio.RepositoryAccess.DocumentInfo SourceDocument, System.Xml.XPath.XPathNavigator nav)
		{
			// creation date
			Dictionary<string, string> attributes = new Dictionary<string, string>();
			ICollection<string> valueList = new List<string>();
			attributes.Add("Name", "CREATION_DATE");
			// Hijri formatting applies only when the page uses it. Otherwise the default
			// DateTime.ToString output is used.
			valueList.Add(m_bUsingHijri ?
				GetHijriDateTime(SourceDocument.CreationTime, true) :
				SourceDocument.CreationTime.ToString());
			nav.AppendChild(XmlNodeHelper.CreateXmlNode("EntryProperty", attributes, valueList));	

			// last modified
			attributes.Clear();
			valueList.Clear();
			attributes.Add("Name", "LAST_MODIFIED");
			valueList.Add(m_bUsingHijri ?
				GetHijriDateTime(SourceDocument.LastModifiedTime, true) :
				SourceDocument.LastModifiedTime.ToString());
			nav.AppendChild(XmlNodeHelper.CreateXmlNode("EntryProperty", attributes, valueList));

            // Owner
            attributes.Clear();
            valueList.Clear();
            attributes.Add("Name", "OWNER");
            valueList.Add(SourceDocument.Owner);
            nav.AppendChild(XmlNodeHelper.CreateXmlNode("EntryProperty", attributes, valueList));

			// Creator
			attributes.Clear();
			valueList.Clear();
			attributes.Add("Name", "CREATOR");
			valueList.Add(SourceDocument.Creator);
			nav.AppendChild(XmlNodeHelper.CreateXmlNode("EntryProperty", attributes, valueList));

            // Filename
            attributes.Clear();
            valueList.Clear();
            attributes.Add("Name", "ENTRY_NAME");
            valueList.Add(SourceDocument.Name.FixNeutralChars());
            nav.AppendChild(XmlNodeHelper.CreateXmlNode("EntryProperty", attributes, valueList));

            // Full Path
            attributes.Clear();
			valueList.Clear();
			attributes.Add("Name", "FULL_PATH");
			string fullPath = "";
            try{
                // For a document at the repository root, only the connection's display name is
                // shown, so the result does not end in a trailing backslash.
                fullPath = string.Equals(@"\", SourceDocument.Path) ? Connection.DisplayName : Connection.DisplayName + SourceDocument.Path;
            }
            catch
            {
                // The path may be unavailable in some access denied scenarios; leave it blank.
            }
            valueList.Add(fullPath);
            nav.AppendChild(XmlNodeHelper.CreateXmlNode("EntryProperty", attributes, valueList));

			// Link to Parent
			attributes.Clear();
			valueList.Clear();
			attributes.Add("Name", "PARENT_LINK");
			string ParentID = "";
			try
			{
				// The target is the Browse page for the parent folder, and
				// Connection.DbOrRepoParam is appended to the query.
				ParentID = this.Page.ResolveUrl("~/Browse.aspx?id=" + SourceDocument.ParentId + '&' + Connection.DbOrRepoParam);
			}
			catch (Exception)
			{				
				// If ResolveUrl throws any exception, set the 
				// parentId to empty string so the content manager
				// will have no vroot information.
				ParentID = "";
			}
			valueList.Add(ParentID);
			nav.AppendChild(XmlNodeHelper.CreateXmlNode("EntryProperty", attributes, valueList));
		}
		#region methods to modify the DOM tree to show each Field
		/// <summary>
		/// Loads the view state of the control.
		/// </summary>
		/// <param name="savedState"></param>
		protected override void LoadViewState(object savedState)
		{
			base.LoadViewState(savedState);
		}

		/// <summary>
		/// Build the final DOM so that it can be used to render.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);
		}

		#endregion

		#region Properties

		/// <summary>
		/// Gets and sets the field count as stored in view state.
		/// </summary>
		private int FieldCount
		{
			get
			{
				if (ViewState["FieldCount"] == null)
					return 0;
				else
					return (int)ViewState["FieldCount"];
			}
			set { ViewState["FieldCount"] = value; }
		}

		/// <summary>
		/// Gets and sets the template name as stroed in view state.
		/// </summary>
		private string TemplateName
		{
			get
			{
				if (ViewState["TemplateName"] == null)
					return "";
				else
					return (string)ViewState["TemplateName"];
			}
			set { ViewState["TemplateName"] = value; }
		}
		#endregion

	}

}
