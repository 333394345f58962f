/*
 * Renders a folder's metadata as HTML by building an XML description of the folder and running it
 * through an XSL stylesheet. SetFolder loads the folder from the repository, sets a default
 * stylesheet path if none was given, and calls BuildXML. BuildXML writes template fields, grouped
 * field rows, fields outside the template, entry properties, tags and the folder name under a
 * FolderProperties root. The transform result is cached in m_innerHTML, and CreateChildControls
 * places it in a LiteralControl inside DisplayDiv. If loading fails, m_innerHTML holds an error
 * span instead, and that span is what CreateChildControls shows.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.XPath;

using WebLinkCommon;
using WLConfigUtility;
using Util;
using Transformation;
using Obnevio.RepositoryAccess;
using System.Collections.Generic;

namespace WebLinkControls
{
	/// <summary>
	/// Summary description for FolderMetadata.
	/// </summary>
	public sealed class FolderMetadata : ScrollingControl
	{
		#region properties

        /// <summary>
        /// Supplies the session, settings cache, field cache and display name used while building
        /// the XML, so it must be set before SetFolder is called.
        /// </summary>
        public WLConnection Connection
        { get; set; }

		#endregion

		#region Instance Variables

		/// <summary>
		/// Localized strings loaded once in the constructor; used for the translation labels, the
		/// tag text alternatives and the error message.
		/// </summary>
		private Internationalizer	m_strings;
		/// <summary>
		/// Chooses Hijri formatting for dates and field values. It is refreshed from the page in
		/// OnLoad and again in SetFolder, so a value built before OnLoad still uses the current
		/// page setting.
		/// </summary>
		private bool				m_bUsingHijri;
		/// <summary>
		/// Holds either the transformed HTML or an error span. SetFolder treats a non-empty value
		/// as already built and returns early.
		/// </summary>
		private string              m_innerHTML;
		private System.Web.UI.LiteralControl m_innerControl;
		private string				m_xslFilePath;
		/// <summary>
		/// The XML built by the last successful SetFolder. CreateChildControls transforms it again
		/// when both it and XslFilePath are present.
		/// </summary>
		private XmlDocument			m_xmlDoc;
		private string              m_xslDefaultPath;
		#endregion

		public FolderMetadata() : base()
		{
			// Relative default path. SetFolder joins it to the application's physical path, e.g.
			// "C:\app" gives "C:\app\.\xsl\folderdisplay.xsl".
			m_xslDefaultPath = ".\\xsl\\folderdisplay.xsl";
			m_strings = new Internationalizer();
			m_strings.LoadStrings();
		}

		/// <summary>
		/// Formats a date in the Hijri calendar, as day/month/year, with a 12-hour time appended
		/// when isDateTime is true. Every call in this class passes true.
		/// </summary>
		private string GetHijriDateTime(DateTime dt, bool isDateTime)
		{
			string strTemp;
			if (isDateTime)
				strTemp = Util.DateTimeExtensions.ToStringAsHijri(dt, "dd/MM/yyyy h:mm:ss tt");
			else
				strTemp = Util.DateTimeExtensions.ToStringAsHijri(dt, "dd/MM/yyyy");
			return strTemp;
		}

		#region Properties

		public string XslFilePath
		{
			get { return m_xslFilePath; }
			set { m_xslFilePath = value;}
		}

		#endregion Properties

		protected override void CreateChildControls()
		{

			// Make sure the base class does its thing.
			base.CreateChildControls();

			// When there is no XML document or no stylesheet, the existing m_innerHTML is kept, so
			// an error span set by SetFolder is still displayed.
			if ((m_xmlDoc != null) && (!string.IsNullOrEmpty(this.XslFilePath)))
			{
				m_innerHTML = XML2XML.xml2xml(m_xmlDoc, this.XslFilePath); 
			}
			
			// A null m_innerHTML here gives an empty literal, which is the result if SetFolder was
			// never called.
			m_innerControl = new System.Web.UI.LiteralControl(m_innerHTML);
			this.DisplayDiv.Attributes["class"] = "FolderMetadataDiv";
			this.DisplayDiv.Controls.Add(m_innerControl);
		}

		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			m_bUsingHijri = Hijri.UsingHijri(Page);
		}

		#region Public Methods

		public void SetFolder(int folderID)
		{
			try 
			{
                m_bUsingHijri = Hijri.UsingHijri(Page);

				// The folder is fetched through the connection's session, so Connection must
				// already be assigned.
				FolderInfo workingFolder = Obnevio.RepositoryAccess.Folder.GetFolderInfo(folderID, this.Connection.Session);
				// An unset XslFilePath falls back to the default stylesheet under the application
				// root. An explicitly set path is left as it is.
				if (m_xslFilePath == null || m_xslFilePath == string.Empty)
				{
                    m_xslFilePath = Path.Combine(this.Page.Request.PhysicalApplicationPath, m_xslDefaultPath);
				}
				
				// If this folder info has previously been set, there
				// is no need to build the html output. But do call
				// EnsureChildControls().
				if (!string.IsNullOrEmpty(m_innerHTML))
					return;

				// BuildXML returns the whole FolderProperties document, and it is kept so
				// CreateChildControls can transform it.
				m_xmlDoc = this.BuildXML(workingFolder);
				m_innerHTML = string.Empty;

				if ((m_xmlDoc != null) && (!string.IsNullOrEmpty(this.XslFilePath)))
				{
					 m_innerHTML = XML2XML.xml2xml(m_xmlDoc, this.XslFilePath);
				}
				//Bind the data to the control, so it will appear
				this.EnsureChildControls();
			}
			catch (ObnevioRepositoryException ex)
			{
				// A disconnect raises the Disconnected event first. The error span is still built,
				// so the page shows the failure text either way.
				if (LFError.IsDisconnected(ex))
				{
					OnDisconnected(new EventArgs());
				}
				// The error text is shown in place of the metadata. Because m_innerHTML is now
				// non-empty, later SetFolder calls take the early return.
				m_innerHTML = string.Format("<span>{0} : {1}</span>", m_strings.GetString("STR_FOLDER_METATDATA_ERROR"), ex.Message);
				Logger.WriteLogEntry(ex, WLLogLevel.WARNING);
			}
			catch (Exception ex)
			{
				m_innerHTML = string.Format("<span>{0} : {1}</span>", m_strings.GetString("STR_FOLDER_METATDATA_ERROR"),ex.Message);
				Logger.WriteLogEntry(ex, WLLogLevel.WARNING);
			}
		}

		#endregion Public Methods

		#region Private Methods

		/// <summary>
		/// Builds the XML in a fixed order under one FolderProperties root: InsertLinks,
		/// Translations, TemplateName, template Field nodes, FieldGroup blocks, the other fields,
		/// EntryProperty nodes, Tags and FolderName.
		/// </summary>
		private XmlDocument BuildXML(FolderInfo SourceFolder)
		{
			int folderId = SourceFolder.Id;
			var fieldValues = SourceFolder.GetFieldValues();
			TemplateInfo tpl = null;
			try
			{
				// If the template lookup fails, tpl stays null and the whole template section is
				// skipped. The folder still gets its other fields, properties and tags.
				tpl = Template.GetInfo(SourceFolder.TemplateName, SourceFolder.Session);
			}
			catch (System.Exception)
			{
			}

			// get the base XML
			XmlDocument newFolderXML = new XmlDocument();
			// The navigator starts at the document root. After FolderProperties is appended, it is
			// moved onto that element, so the nodes that follow become its children.
			XmlNode root = newFolderXML.SelectSingleNode("/");
			XPathNavigator nav = root.CreateNavigator();
			nav.AppendChild(XmlNodeHelper.CreateXmlNode("FolderProperties", null, null));
			XPathNodeIterator iter = nav.Select("/FolderProperties");
			iter.MoveNext();    // move the iter to the first match
			nav = iter.Current; // now we have placeholder for FolderProperties node

            // Maps each label key to its localized string. The map goes into the XML as a
            // translations node, so the document carries its own display labels.
            var dict = new Dictionary<string, string>();
            dict["FIELDS"] = m_strings.GetString("STR_FIELDS");
            dict["TEMPLATE"] = m_strings.GetString("STR_TEMPLATE");
            dict["SUPPLEMENTAL_FIELDS"] = m_strings.GetString("STR_SUPPLEMENTAL_FIELDS");
            dict["NO_TEMPLATE_SELECTED"] = m_strings.GetString("STR_NO_TEMPLATE_ASSIGNED");
            dict["ENTRY_PROPERTIES"] = m_strings.GetString("STR_ENTRY_PROPERTIES");
            dict["CREATION_DATE"] = m_strings.GetString("STR_CREATION_DATE");
            dict["LAST_MODIFIED"] = m_strings.GetString("STR_LAST_MODIFIED");
            dict["OWNER"] = m_strings.GetString("STR_OWNER");
            dict["CREATOR"] = m_strings.GetString("STR_CREATOR");
            dict["METADATA"] = m_strings.GetString("STR_METADATA");
            dict["FOLDER_PROPERTIES"] = m_strings.GetString("STR_FOLDER_PROPERTIES");
            dict["FULL_PATH"] = m_strings.GetString("STR_FULL_PATH");
            dict["NO_METADATA_ASSIGNED"] = m_strings.GetString("STR_NO_METADATA_ASSIGNED");
            dict["TAGS"] = m_strings.GetString("STR_TAGS");
            dict["NOTES"] = m_strings.GetString("STR_NOTES");
            dict["DESCRIPTION"] = m_strings.GetString("STR_DESCRIPTION");
            dict["HIDE"] = m_strings.GetString("STR_HIDE");
            dict["SHOW"] = m_strings.GetString("STR_SHOW");
            dict["COLLAPSE"] = m_strings.GetString("STR_COLLAPSE");
            dict["EXPAND"] = m_strings.GetString("STR_EXPAND");
            dict["FOLDER"] = m_strings.GetString("STR_FOLDER");

			// First we need some general settings
			UserSettings sett = Connection.SettingsCache.GetUserSettings(Connection);
			// The user's InsertLinks setting, which defaults to true when absent, is written with
			// bool.ToString, so the element text is "True" or "False".
			nav.AppendChild("<InsertLinks>" + UserSettings.GetBooleanValue(sett["[WebLink]InsertLinks"], true) + "</InsertLinks>");

			nav.AppendChild(XmlNodeHelper.CreateTranslationsNode(dict));

			if(tpl != null)
			{
                // For each field group id, a list of the group's fields and their row-aligned
                // values, collected in template field order.
                var groupIdMaps = new Dictionary<int, List<KeyValuePair<string, List<string>>>>();
                
                // For each field group id, the highest row number seen so far. This value sets how
                // many rows the group renders.
                var groupRows = new Dictionary<int, int>();

                nav.AppendChild(XmlNodeHelper.CreateXmlNode("TemplateName", null, tpl.Name));

				//This section of code will insert information about every field available in the
				//template. Fields that don't have a value will not contain any content.
				foreach(FieldInfo fld in tpl.Fields)
				{
					bool valueInList;
                    // The 1-based position of the field in the folder's values is written as
                    // InTemplateIndex. It is also the index used to look up the field's group id.
                    int insertIndex = fieldValues.PositionOfField(fld.Name, out valueInList);
					object value;
					// Only template fields that have a value on the folder produce output here.
					// Fields with no value are left out entirely.
					if (fieldValues.TryGetValue(fld.Name, out value))
					{	
						Dictionary<string,string> attribs = new Dictionary<string,string>();
						attribs.Add("FieldName", fld.Name);
						attribs.Add("InTemplate", "true");
						attribs.Add("InTemplateIndex", insertIndex.ToString());

                        List<string> values = FieldValueHelper.GetFieldAsStringList(fld, value, m_bUsingHijri);

                        var currentFieldGroupId = fieldValues.GetFieldGroupId(insertIndex);
                        // A group id of 0 means the field is not in a group, so it is emitted as a
                        // single Field node with all its values.
                        if (currentFieldGroupId == 0)
                        {
                            nav.AppendChild(XmlNodeHelper.CreateXmlNode("Field", attribs, values));
                            continue;
                        }

                        if(!groupRows.ContainsKey(currentFieldGroupId))
                            groupRows[currentFieldGroupId] = 0;

                        var valueRowNumbers = fieldValues.GetFieldRowNumbers(fld.Name);
                        if (valueRowNumbers == null)
                            continue;
                        // A single row number of 0 marks a field that cannot be placed in rows, so
                        // it is left out of the group.
                        if(valueRowNumbers.Count == 1 && valueRowNumbers[0] == 0) // Ignore unsupported fields
                            continue;

                        foreach (int valueRowNum in valueRowNumbers)
                        {
                            groupRows[currentFieldGroupId] = Math.Max(groupRows[currentFieldGroupId], valueRowNum);
                        }

                        // Values are spread into 1-based rows, with gaps left empty. For example,
                        // rows [1,3] with values ["x","y"] give ["x","","y"]. If rows outnumber
                        // values, the extra rows get an empty string.
                        var valuesArray = new string[groupRows[currentFieldGroupId]];
                        for (int i = 0; i < valuesArray.Length; i++)
                        {
                            valuesArray[i] = string.Empty;
                        }

                        int valueNum = 0;
                        for (int i = 0; i < valueRowNumbers.Count; i++)
                        {
                            valuesArray[valueRowNumbers[i] - 1] = values.Count > valueNum ? values[valueNum] : string.Empty;
                            valueNum++;
                        }

                        List<KeyValuePair<string, List<string>>> fieldGroupRow;
                        // Fields join the group's list in template order, and this order becomes
                        // the column order inside each FieldGroupRow.
                        if(groupIdMaps.TryGetValue(currentFieldGroupId, out fieldGroupRow))
                        {
                            fieldGroupRow.Add(new KeyValuePair<string, List<string>>(fld.Name, new List<string>(valuesArray)));
                        }
                        else
                        {
                            fieldGroupRow = new List<KeyValuePair<string, List<string>>>();
                            fieldGroupRow.Add(new KeyValuePair<string, List<string>>(fld.Name, new List<string>(valuesArray)));
                            groupIdMaps.Add(currentFieldGroupId, fieldGroupRow);
                        }
					}
				}

                // Insert all the field groups.
                if (groupIdMaps.Count > 0)
                {
                    StringBuilder allFieldGroups = new StringBuilder();
                    foreach (int groupId in groupIdMaps.Keys)
                    {
                        // A group whose highest row number stayed 0 is skipped and produces no
                        // FieldGroup element.
                        if (groupRows[groupId] == 0)
                            continue;

                        // The array is sized by the group's final row count. A field collected
                        // while that count was still smaller has a shorter list, and its missing
                        // rows are filled with "".
                        string[] fieldGroupRows = new string[groupRows[groupId]];
                        var fieldGroup = groupIdMaps[groupId];
                        allFieldGroups.Append("<FieldGroup>");

                        // Place so that the first field is in a field group, the second is in a field group, etc.
                        foreach (var kvd in fieldGroup)
                        {
                            // Each row i gets one Field node per field, taken from that field's
                            // i-th value. For example, field A ["x"] and field B ["p","q"] give
                            // row 1 = A:x,B:p and row 2 = A:"",B:q.
                            for (int i = 0; i < fieldGroupRows.Length; i++)
                            {
                                // now just put in the row
                                var attribs = new Dictionary<string, string>();
                                attribs.Add("FieldName", kvd.Key);

                                if (fieldGroupRows[i] == null)
                                    fieldGroupRows[i] = "";

                                fieldGroupRows[i] += XmlNodeHelper.CreateXmlNode("Field", attribs, new List<string>() { (kvd.Value.Count > i) ? kvd.Value[i] : ""});
                            }
                        }

                        // Each row's concatenated Field markup is wrapped in a FieldGroupRow. All
                        // groups are built as one string and appended to FolderProperties in a
                        // single call.
                        foreach (string fieldGroupRow in fieldGroupRows)
                        {
                            allFieldGroups.Append("<FieldGroupRow>");
                            allFieldGroups.Append(fieldGroupRow);
                            allFieldGroups.Append("</FieldGroupRow>");
                        }

                        allFieldGroups.Append("</FieldGroup>");
                    }
                    nav.AppendChild(allFieldGroups.ToString());
                }
			}

            // Goes through every value on the folder again. Only entries for which PositionOfField
            // reports valueInList are emitted, marked InTemplate=false with index 0.
            foreach(var kvp in fieldValues)
            {
                var key = kvp.Key;

                bool valueInList;
                int insertIndex = fieldValues.PositionOfField(key, out valueInList);
                
                if (!valueInList)
                    continue;

                Dictionary<string, string> attribs = new Dictionary<string, string>();

                attribs.Add("FieldName", key);
                attribs.Add("InTemplate", "false");
                attribs.Add("InTemplateIndex", "0");

                // The field definition comes from the connection's field cache rather than from
                // the template, because these entries are handled outside the template loop.
                FieldInfo field = Connection.FieldCache.RetrieveTemplateField(Connection.Session, key);
                
                var values = FieldValueHelper.GetFieldAsStringList(field, kvp.Value, m_bUsingHijri);

                // Now add the field
                nav.AppendChild(XmlNodeHelper.CreateXmlNode("Field", attribs, values));
            }

			AddEntryProperties(SourceFolder, nav);

			// Now we have to add the tags.
			try
			{
				// The Tags element is created and the navigator is moved into it, so TagCount and
				// each Tag become its children.
				nav.AppendChild(XmlNodeHelper.CreateXmlNode("Tags", null, null));
				iter = nav.Select("/FolderProperties/Tags");
				iter.MoveNext();
				nav = iter.Current;

				EntryTagCollection tags = null;
				try 
				{
					// If reading the assigned tags fails, a TagCount of 0 is written at this
					// point.
					tags = SourceFolder.GetAssignedTags();
				}
				catch (Exception) 
				{
					nav.AppendChild(XmlNodeHelper.CreateXmlNode("TagCount", null, "0"));
				}

                // Assigned tags keyed by tag id, holding each tag's comment. This lets the loop
                // over all tags mark which ones are applied and fill in their notes.
                System.Collections.Generic.Dictionary<int, string> tagComments = new Dictionary<int, string>();
                
                foreach (EntryTag tag in tags)
				{
                    tagComments.Add(tag.TagId, tag.Comment);
				}

				// TagCount counts only the assigned tags, while the loop below writes every tag
				// defined in the repository.
				nav.AppendChild(XmlNodeHelper.CreateXmlNode("TagCount", null, tags.Count.ToString()));

				using (TagInfoReader reader2 = Tag.EnumAll(Connection.Session))
				{
					foreach (TagInfo tag in reader2)
					{
						Dictionary<string, string> attribs = null;
						Dictionary<string,string> nodeItems = new Dictionary<string,string>();
                        
						// A tag is marked applied only if its id is among the folder's assigned
						// tags. Unassigned tags get empty notes.
						bool isApplied = tagComments.ContainsKey(tag.Id);
						nodeItems.Add("TagName", tag.Name);
             
                        nodeItems.Add("IsApplied", isApplied ? "true" : "false");
						nodeItems.Add("TagDescription", tag.Description);
						
                        nodeItems.Add("TagNotes", isApplied ? tagComments[tag.Id] : "");
                        
						nodeItems.Add("TagId", tag.Id.ToString());
						// Security tags and informational tags differ only in IsSecurity, the
						// localized text alternative and the icon CSS class.
						if (tag.IsSecure == true)
						{
							nodeItems.Add("IsSecurity", "true");
							nodeItems.Add("TextAlternative", m_strings.GetString("SECURITY_TAG"));
						}
						else
						{
							nodeItems.Add("IsSecurity", "false");
							nodeItems.Add("TextAlternative", m_strings.GetString("INFORMATIONAL_TAG"));
						}

						nodeItems.Add("DefaultIconClass", tag.IsSecure ? "TagDisplaySecurity": "TagDisplayInformational");
                        
						nav.AppendChild(XmlNodeHelper.CreateXmlNode("Tag", attribs, nodeItems));
					}
				}
			}
			catch (Exception e)
			{
				// Any failure while building tags is logged at DEBUG level and the XML build
				// continues, so the folder name is still added.
				Logger.WriteLogEntry(e, WLLogLevel.DEBUG);
			}

			// Go back to the FolderProperties node so we can properly append information
			iter = nav.Select("/FolderProperties"); 
			iter.MoveNext();
			nav = iter.Current;

            // Now we need the folder name:
			string FolderName = string.IsNullOrEmpty(SourceFolder.Name) ? this.Connection.DisplayName : SourceFolder.Name;
			nav.AppendChild(XmlNodeHelper.CreateXmlNode("FolderName", null, FolderName));
			
			return newFolderXML;
		}

		//This function adds the node EntryProperties to the XML which is a list of all the properties wich can be found on the 
		//Properties Tab in the Obnevio Client (excluding the tags).
		private void AddEntryProperties(FolderInfo SourceFolder, XPathNavigator nav)
		{
			
			// One attribute map and one value list are reused for all five properties, and they
			// are cleared before each property node is built.
			Dictionary<string,string> attribs = new Dictionary<string,string>();
			ICollection<string> values = new List<string>();
			
			attribs.Add("Name", "FULL_PATH");
			string path = "";
			try 
			{
				// The root path "\" becomes just the display name. Any other path is appended to
				// it, e.g. "Repo" + "\A\B" gives "Repo\A\B". If reading the path throws, the path
				// is left empty.
				if (string.Equals("\\", SourceFolder.Path))
				{
					path = this.Connection.DisplayName;	
				}
				else 
				{
					path = this.Connection.DisplayName + SourceFolder.Path;
				}
			}
			catch {}
			values.Add(path);
			nav.AppendChild(XmlNodeHelper.CreateXmlNode("EntryProperty", attribs, values));

			attribs.Clear();
			values.Clear();
			attribs.Add("Name", "CREATION_DATE");
			// Without Hijri, the dates use DateTime.ToString(), which formats them in the current
			// thread culture.
			values.Add((m_bUsingHijri) ? GetHijriDateTime(SourceFolder.CreationTime, true) : SourceFolder.CreationTime.ToString());
			nav.AppendChild(XmlNodeHelper.CreateXmlNode("EntryProperty", attribs, values));

			attribs.Clear();
			values.Clear();
			attribs.Add("Name", "LAST_MODIFIED");
			values.Add((m_bUsingHijri) ? GetHijriDateTime(SourceFolder.LastModifiedTime, true) : SourceFolder.LastModifiedTime.ToString()); 
			nav.AppendChild(XmlNodeHelper.CreateXmlNode("EntryProperty", attribs, values));

			attribs.Clear();
			values.Clear();
			attribs.Add("Name", "OWNER");
			values.Add(SourceFolder.Owner);
			nav.AppendChild(XmlNodeHelper.CreateXmlNode("EntryProperty", attribs, values));

			attribs.Clear();
			values.Clear();
			attribs.Add("Name", "CREATOR");
			values.Add(SourceFolder.Creator);
			nav.AppendChild(XmlNodeHelper.CreateXmlNode("EntryProperty", attribs, values));
		}


		#endregion Private Methods

		protected override void LoadViewState(object savedState)
		{
			base.LoadViewState (savedState);
		}

		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender (e);
		}
	}
}
