/*
 * Converts named column profiles between an in-memory list and a compact XML string kept as a user
 * attribute, and migrates legacy column-display settings into the XML layout format.
 * XmlAllColumnProfiles holds the list. ToUserAttributeString maps each profile onto the
 * InternalColumnProfileState and InternalColumnState serialization types and writes them through
 * InternalColumnProfilesXML, and FromUserAttributeString runs the reverse path. ColumnHelpers
 * parses the old semicolon-separated column strings, gathers the legacy ColumnDisplay keys into an
 * XmlAllColumnDisplays, and stores strings longer than the size cap as numbered chunks behind a
 * placeholder value. The Internal* classes fix the XML element and attribute names that both
 * directions depend on.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Linq;
using System.IO;
using System.Text;
using Obnevio.WebAccess.Common.Util.ColumnDisplaySerialization;

namespace Obnevio.WebAccess.Common.Util
{
    #region XML Column Profiles

    #region ColumnProfileDefinition

    /// <summary>
    /// Holds column profiles identified by name. Names are compared with string.Equals, which is
    /// ordinal and case-sensitive, and a null name matches only another null name.
    /// </summary>
    public class XmlAllColumnProfiles
    {
        #region Data
        /// <summary>
        /// Kept in insertion order; SetProfile moves a replaced profile to the end, and
        /// FromUserAttributeString assigns a whole new list here.
        /// </summary>
        public System.Collections.Generic.List<XmlProfileDefinition> Profiles; // needs to be public to serialize
        #endregion

        // ********************************************************
        // CONSTRUCTORS
        // ********************************************************
        #region constructors

        /// <summary>
        /// Parameterless constructor to allow serialization
        /// </summary>
        /// <remarks>
        /// See <see>can-deserialize-a-classes-constructor-not-be-called</see>
        /// </remarks>
        public XmlAllColumnProfiles()
        {
            // An empty list is also what FromUserAttributeString returns when the stored string
            // cannot be parsed.
            this.Profiles = new List<XmlProfileDefinition>();
        }

        #endregion

        // ********************************************************
        // HELPER METHODS
        // ********************************************************
        #region helpers

        public System.Collections.Generic.List<string> GetAvailableColumnProfileNames()
        {
            // Names come out in list order, with null names included as null entries.
            return this.Profiles.Select(x => x.Name).ToList();
        }

        /// <summary>
        /// Replace-or-insert: all entries with the same name are removed, then the given instance
        /// itself is appended, so the container keeps that reference and later changes to it show
        /// here. The result is always true.
        /// </summary>
        public bool SetProfile(XmlProfileDefinition profile)
        {
            this.Profiles.RemoveAll(x => string.Equals(x.Name, profile.Name));
            this.Profiles.Add(profile);
            return true;
        }

        /// <summary>
        /// Get a copy of the profile from this container.
        /// Modifying the returned profile won't change internal structure.
        /// </summary>
        /// <param name="profileName"></param>
        /// <returns>Returns a copy of the profile or null if the profile doesn't exist.</returns>
        public XmlProfileDefinition GetProfileByName(string profileName)
        {
            // Only the first match is used. SetProfile keeps names unique, but a list assigned
            // directly or read from XML can hold duplicates.
            var p = this.Profiles.Find(x => string.Equals(x.Name, profileName)) ?? null;
            return p == null ? null : new XmlProfileDefinition(p);
        }

        public bool RemoveProfileByName(string profileName)
        {
            // Removes every entry with that name; false means none matched.
            int numRemoved = this.Profiles.RemoveAll(x => string.Equals(x.Name, profileName));
            return numRemoved > 0;
        }

        #endregion

        // ********************************************************
        // SERIALIZATION
        // ********************************************************
        #region serialization

        public string ToUserAttributeString()
        {
            // Each profile becomes an InternalColumnProfileState whose InternalColumnState entries
            // carry the XML attribute names, and InternalColumnProfilesXML writes them as one line
            // of text.
            InternalColumnProfilesXML xml = new InternalColumnProfilesXML();
            xml.profiles = GetInternalColumnProfileStates(this.Profiles);
            string output = xml.Serialize();
            return output;
        }
        
        /// <summary>
        /// Use this to convert the full xml string into XmlAllColumnDisplays content.
        /// </summary>
        public static XmlAllColumnProfiles FromUserAttributeString(string xml)
        {
            XmlAllColumnProfiles result = new XmlAllColumnProfiles();
            try
            {
                // Throws for null or malformed input; the catch below then leaves the empty
                // container.
                InternalColumnProfilesXML internalXmlProfiles = InternalColumnProfilesXML.DeserializeFromString(xml);
                // Profiles is replaced only after every profile converts, so a failure never
                // leaves a partly filled list.
                result.Profiles = GetXmlColumnProfilesStates(internalXmlProfiles.profiles);
            }
            catch (Exception)
            {
                // deserialization error - return default.
            }
            return result;
        }

        /// <summary>
        /// Converts profiles one to one, keeping profile order and each profile's column order.
        /// </summary>
        private static InternalColumnProfileState[] GetInternalColumnProfileStates(List<XmlProfileDefinition> profiles)
        {
            List<InternalColumnProfileState> result = new List<InternalColumnProfileState>();

            for (int i = 0; i < profiles.Count; i++)
            {
                InternalColumnProfileState internalProfileState = new InternalColumnProfileState(
                    profiles[i].Name,
                    profiles[i].Columns.Select(x => new InternalColumnState(x)).ToArray()
                );
                result.Add(internalProfileState);
            }
            return result.ToArray();
        }

        /// <summary>
        /// Inverse of GetInternalColumnProfileStates: each stored column becomes an
        /// XmlSingleColumnInfo, in document order.
        /// </summary>
        private static List<XmlProfileDefinition> GetXmlColumnProfilesStates(InternalColumnProfileState[] profiles)
        {
            List<XmlProfileDefinition> result = new List<XmlProfileDefinition>();

            for (int i = 0; i < profiles.Length; i++)
            {
                XmlProfileDefinition xmlProfiles = new XmlProfileDefinition(
                    profiles[i].Name, 
                    profiles[i].ColumnDisplay.Select(x => new XmlSingleColumnInfo(x)).ToList()
                );
                result.Add(xmlProfiles);
            }
            return result;
        }

        #endregion
    }
    #endregion

    #endregion

    #region Helpers

    /// <summary>
    /// Legacy column-string parsing, migration of old ColumnDisplay settings, and writing of long
    /// XML values into the user settings store.
    /// </summary>
    public static class ColumnHelpers
    {
        // This value is stored in the User Profile to keep track of the column display.
        // I'm capping it at 3000 because it gets too big for the datatype. It should not approach that level.
        private const int MaxColumnProfileCharLength = 3000;

        /// <summary>
        /// Convert an old string to the new list.
        /// </summary>
        /// <param name="oldValue"></param>
        /// <returns></returns>
        public static List<XmlSingleColumnInfo> LegacyFormatToXmlSingleColumnList(string oldValue)
        {
            List<XmlSingleColumnInfo> result = new List<XmlSingleColumnInfo>();
            // Null gives an empty list; an empty string still yields the N column added below.
            if (oldValue == null) return result;

            // Ensures an N column exists: unless the string already has an N entry or a Name
            // field, an N column of width 0 goes first. Example: F"Title",150;D,80 becomes
            // N,0;F"Title",150;D,80 and yields three columns.
            if (!oldValue.Contains("N,") && !oldValue.Contains("F\"Name\""))
            {
                oldValue = "N,0;" + oldValue;
            }

            string[] parts = oldValue.Split(";".ToCharArray());
            foreach (string part in parts)
            {
                // Each entry must split into exactly a name and a width. Empty entries, such as
                // the one after a trailing semicolon, and entries with extra commas are skipped.
                string[] pieces = part.Split(",".ToCharArray());
                if (pieces.Length == 2)
                {
                    string name = pieces[0];
                    string width = pieces[1];

                    // A name wrapped as F"..." is a document field and anything else is a system
                    // column code. For F"Title", which is 8 characters, Substring(2, 5) gives
                    // Title.
                    ColumnDisplayStateTypeEnum t = (name.StartsWith("F\"") && name.EndsWith("\"")) ? ColumnDisplayStateTypeEnum.Field : ColumnDisplayStateTypeEnum.System;
                    string fieldName = t == ColumnDisplayStateTypeEnum.Field ? name.Substring(2, name.Length - 3) : null;
                    string systemCol = t == ColumnDisplayStateTypeEnum.System ? name : null;

                    int vWidth = 100;
                    // TryParse sets vWidth even when it fails, so a width that isn't an integer
                    // ends up 0.
                    int.TryParse(width, out vWidth);

                    // Legacy entries carry no sort data, so priority is 0 and order is
                    // Unspecified.
                    var ci = new XmlSingleColumnInfo(t, fieldName, systemCol, vWidth, 0, ColumnDisplaySortOrderEnum.Unspecified);
                    result.Add(ci);
                }
            }

            return result;
        }
        
        #region migrate

        /// <summary>
        /// Migrate legacy settings to WebLinkControls.UserSettings.
        /// </summary>
        /// <param name="settings"></param>
        /// <returns></returns>
        public static bool MigrateColumnDisplay(WebLinkControls.UserSettings settings)
        {
            // Views without a legacy key keep whatever the XmlAllColumnDisplays constructor sets.
            XmlAllColumnDisplays data = new XmlAllColumnDisplays();
            foreach (string key in settings.GetKeysByPrefix("SETTINGS", true))
            {
                // The first ten characters of each returned key are dropped before the
                // ColumnDisplay name test, so every key must be at least that long.
                string keyName = key.Substring(10);
                if (keyName.StartsWith("ColumnDisplay"))
                {
                    string value = settings.GetUserAttribute(key, false);
                    ProcessKeyValuePair(data, keyName, value);
                }
            }
            // Written through SetXmlAttribute so a long XML string is split into chunks; the key
            // has the [category]name form that the four-argument overload builds.
            ColumnHelpers.SetXmlAttribute("[XmlColumnDisplay]Data", data.ToUserAttributeString(), settings);
            // The flag is set after the data, and both are saved by the one Update call; the
            // method reports true in every case.
            settings.SetUserAttribute("[XmlColumnDisplay]HasMigrated", "true");
            settings.Update();
            return true;
        }

        /// <summary>
        /// Stores a value under name. Once the value reaches MaxColumnProfileCharLength characters,
        /// name holds MULTI-ATTR:n and the text is spread over name0 to name(n-1) in order. Any
        /// exception from the settings store is caught here and not passed on.
        /// </summary>
        public static void SetXmlAttribute(string name, string xmlstring, WebLinkControls.UserSettings settings)
        {
            try
            {
                //first clear old values

                try
                {
                    string oldvalue = settings[name];
                    // Chunks of an earlier long value are cleared first, so a shorter new value
                    // leaves no stale numbered keys. A count that fails to parse only skips this
                    // cleanup.
                    if (oldvalue != null && oldvalue.StartsWith("MULTI-ATTR:"))
                    {
                        string s = oldvalue.Substring("MULTI-ATTR:".Length);
                        int count = int.Parse(s);
                        for (int i = 0; i < count; i++)
                        {
                            string key = name + string.Format("{0}", i);
                            settings.SetUserAttribute(key, null);
                        }
                    }
                }
                catch { }

                //set new values

                if (xmlstring == null || xmlstring.Length < MaxColumnProfileCharLength)
                {
                    // A null value or one shorter than 3000 characters is stored as-is,
                    // overwriting any placeholder; exactly 3000 takes the chunked path as one
                    // chunk.
                    settings.SetUserAttribute(name, xmlstring);
                }
                else
                {   //break the value into multiple parts
                    // Decimal division keeps the fraction for Ceiling: 7000 characters gives 2.33,
                    // so three chunks and the placeholder MULTI-ATTR:3.
                    decimal cd = (decimal)xmlstring.Length / MaxColumnProfileCharLength;
                    int iter = decimal.ToInt32(decimal.Ceiling(cd));

                    //write a placeholder value
                    settings.SetUserAttribute(name, "MULTI-ATTR:" + iter);

                    for (int i = 0; i < iter; i++)
                    {
                        string key = name + string.Format("{0}", i);
                        // The last chunk takes the remainder: for 7000 characters, chunk 2 starts
                        // at 6000 and has min(3000, 1000) = 1000 characters.
                        int size = Math.Min(MaxColumnProfileCharLength, xmlstring.Length - i * MaxColumnProfileCharLength);
                        settings.SetUserAttribute(key, xmlstring.Substring(i * MaxColumnProfileCharLength, size));
                    }
                }
            }
            catch
            {}
        }

        /// <summary>
        /// Category XmlColumnDisplay and name Data give the key [XmlColumnDisplay]Data.
        /// </summary>
        public static void SetXmlAttribute(string category, string name, string xmlstring, WebLinkControls.UserSettings settings)
        {
            ColumnHelpers.SetXmlAttribute(string.Format("[{0}]{1}", category, name), xmlstring, settings);
        }

        /// <summary>
        /// Process a single key/value pair from the settings store
        /// If keyname doesn't match what we're looking for, return.
        /// 
        /// (This function is O(N) where N is the max key name string length, which we're choosing to be small. define as O(1).
        /// </summary>
        /// <param name="columnDisplays">Destination storage structure</param>
        /// <param name="keyNameNoPrefix">The key string, without the "SETTING" prefix, either ColumnDisplay, ColumnDisplaySearch, ColumnDisplayRecycleBin or ColumnDisplay$(id) </param>
        /// <param name="keyValue">The value from the key.</param>
        private static void ProcessKeyValuePair(XmlAllColumnDisplays columnDisplays, string keyNameNoPrefix, string keyValue)
        {
            // Exact names are tested first, so the Search and RecycleBin keys never reach the
            // numeric parse below.
            if (String.Equals(keyNameNoPrefix, "ColumnDisplay"))
            {   // All Folders
                columnDisplays.AllFolders = new XmlAllFoldersLayout(keyValue);
                return;
            }
            if (String.Equals(keyNameNoPrefix, "ColumnDisplaySearch"))
            {  // Search
                columnDisplays.Search = new XmlSearchLayout(keyValue);
                return;
            }
            if (String.Equals(keyNameNoPrefix, "ColumnDisplayRecycleBin"))
            {  // Recycle Bin
                columnDisplays.RecycleBin = new XmlRecycleBinLayout(keyValue);
                return;
            }

            int parsedLayoutId = -2;
            // The suffix after ColumnDisplay must parse as a whole Int32, sign allowed:
            // ColumnDisplay42 gives 42 and ColumnDisplay-1 gives -1, while any other suffix leaves
            // the pair unused. The caller has already checked the prefix, so Substring stays in
            // range.
            if (Int32.TryParse(keyNameNoPrefix.Substring("ColumnDisplay".Length), out parsedLayoutId))
            {   // Unique folders (folder id >= 0), Archive + Roster (folder id == -1)
                columnDisplays.SetFolder(new XmlUniqueFolderLayout(parsedLayoutId, keyValue));
            }

        }

        #endregion
    }

    #endregion

    namespace ColumnDisplaySerialization
    {
        #region Serialization classes
        /// <summary>
        /// XML form of one column. Type and Width are always written. The other four attributes are
        /// left out whenever the matching Specified property below is false, following
        /// XmlSerializer's rule for a public bool member named after a field plus Specified.
        /// </summary>
        public class InternalColumnState
        {
            [System.Xml.Serialization.XmlAttribute(AttributeName = "Type")]
            public ColumnDisplayStateTypeEnum ColumnDisplayStateType;

            [System.Xml.Serialization.XmlAttribute(AttributeName = "Field")]
            public string FieldName;

            [System.Xml.Serialization.XmlAttribute(AttributeName = "ColCode")]
            public string SystemColumnCode;

            [System.Xml.Serialization.XmlAttribute(AttributeName = "Width")]
            public int Width;

            [System.Xml.Serialization.XmlAttribute(AttributeName = "SortPriority")]
            public int SortPriority;

            [System.Xml.Serialization.XmlAttribute(AttributeName = "SortOrder")]
            public ColumnDisplaySortOrderEnum SortOrder;
            
            // default constructor
            public InternalColumnState()
            {
            }

            // for internal serialization
            public InternalColumnState(XmlSingleColumnInfo input)
            {
                ColumnDisplayStateType = input.ColumnDisplayStateType;
                FieldName = input.FieldName;
                SystemColumnCode = input.SystemColumnCode;
                Width = input.Width;
                // Null sort values become the type defaults: priority 0 and
                // default(ColumnDisplaySortOrderEnum).
                SortOrder = input.SortOrder.GetValueOrDefault();
                SortPriority = input.SortPriority.GetValueOrDefault();
            }

            // for deep comparison
            public override bool Equals(object otherObj)
            {
                if (otherObj == null) return false;
                if (!(otherObj is InternalColumnState)) return false;
                InternalColumnState other = otherObj as InternalColumnState;

                // Compares all six fields by value; strings compare ordinally and two nulls count
                // as equal.
                return (this.ColumnDisplayStateType == other.ColumnDisplayStateType &&
                        string.Equals(this.FieldName, other.FieldName) &&
                        string.Equals(this.SystemColumnCode, other.SystemColumnCode) &&
                        this.Width == other.Width &&
                        this.SortPriority == other.SortPriority &&
                        this.SortOrder == other.SortOrder);
            }
            public override int GetHashCode()
            {
                return base.GetHashCode();
            }

            /// <summary>
            /// Return true when this field has been specified with a value
            /// </summary>
            public bool FieldNameSpecified { get { return !string.IsNullOrEmpty(this.FieldName); } }
            /// <summary>
            /// Null and empty codes are both omitted, so an empty code, like an empty FieldName,
            /// comes back as null after a round trip.
            /// </summary>
            public bool SystemColumnCodeSpecified { get { return !string.IsNullOrEmpty(this.SystemColumnCode); } }
            /// <summary>
            /// Zero or negative priorities are not written and read back as 0.
            /// </summary>
            public bool SortPrioritySpecified { get { return this.SortPriority > 0; } }
            /// <summary>
            /// When SortOrder is missing on reading, the field keeps the enum's default value.
            /// </summary>
            public bool SortOrderSpecified { get { return this.SortOrder != ColumnDisplaySortOrderEnum.Unspecified; } }
        }

        /// <summary>
        /// Numeric id plus column list of one layout, written as a columns element holding column
        /// elements.
        /// </summary>
        public class InternalColumnLayoutState
        {
            [System.Xml.Serialization.XmlAttribute(AttributeName = "id")]
            public int id;

            [XmlArrayAttribute(ElementName="columns"), XmlArrayItemAttribute(ElementName="column")]
            public InternalColumnState[] ColumnDisplay;
        }

        /// <summary>
        /// XML form of one named profile; XmlSerializer uses the parameterless constructor when
        /// reading.
        /// </summary>
        public class InternalColumnProfileState
        {
            [System.Xml.Serialization.XmlAttribute(AttributeName = "name")]
            public string Name;

            [XmlArrayAttribute(ElementName = "columns"), XmlArrayItemAttribute(ElementName = "column")]
            public InternalColumnState[] ColumnDisplay;

            public InternalColumnProfileState()
            {
            }

            public InternalColumnProfileState(string name, InternalColumnState[] columnDisplay)
            {
                this.Name = name;
                this.ColumnDisplay = columnDisplay;
            }
        }
        
        /// <summary>
        /// Internal class to track the mapping between a folder and a layout.
        /// </summary>
        public class InternalFolderState
        {
            [System.Xml.Serialization.XmlAttribute(AttributeName = "id")]
            public int id;
            [System.Xml.Serialization.XmlAttribute(AttributeName = "layoutid")]
            public int layoutid;

            public InternalFolderState() { }

            public InternalFolderState(int inId, int inLayoutId)
            {
                this.id = inId;
                this.layoutid = inLayoutId;
            }
        }

        /// <summary>
        /// Internal class to track the mapping between the all folders view and a layout.
        /// </summary>
        public class InternalAllFolderState
        {
            [System.Xml.Serialization.XmlAttribute(AttributeName = "layoutid")]
            public int layoutid;

            public InternalAllFolderState() { }

            public InternalAllFolderState(int inLayoutid)
            {
                this.layoutid = inLayoutid;
            }
        }

        /// <summary>
        /// The search, recycle bin and recent-items states share the single layoutid shape of
        /// InternalAllFolderState; only their element names in InternalColumnDisplayXML differ.
        /// </summary>
        public class InternalSearchState
        {
            [System.Xml.Serialization.XmlAttribute(AttributeName = "layoutid")]
            public int layoutid;

            public InternalSearchState() { }

            public InternalSearchState(int inLayoutid)
            {
                this.layoutid = inLayoutid;
            }
        }

        public class InternalRecycleBinState
        {
            [System.Xml.Serialization.XmlAttribute(AttributeName = "layoutid")]
            public int layoutid;

            public InternalRecycleBinState() { }

            public InternalRecycleBinState(int inLayoutid)
            {
                this.layoutid = inLayoutid;
            }
        }

        public class InternalRecentItemsState
        {
            [System.Xml.Serialization.XmlAttribute(AttributeName = "layoutid")]
            public int layoutid;

            public InternalRecentItemsState() { }

            public InternalRecentItemsState(int inLayoutid)
            {
                this.layoutid = inLayoutid;
            }
        }

        #endregion
        #region XML object
        /// <summary>
        /// Resulting shape: columnprofiles, then a profiles wrapper named after the field, one
        /// profile element per entry with a name attribute, then columns and column elements
        /// carrying the column attributes.
        /// </summary>
        [XmlRoot("columnprofiles", Namespace = "")]
        public class InternalColumnProfilesXML
        {
            [XmlArrayItem("profile")] // array elements
            public InternalColumnProfileState[] profiles;
            
            /// <summary>
            /// Serialize this class.
            /// </summary>
            /// <returns></returns>
            public string Serialize()
            {
                // Writes one line with no indentation or newlines. Because the XmlWriter wraps a
                // StringWriter, the XML declaration names the StringWriter's encoding rather than
                // the Encoding setting.
                XmlSerializer xs = new XmlSerializer(typeof(InternalColumnProfilesXML));
                using (var sw = new StringWriter())
                {
                    System.Xml.XmlWriterSettings settings = new System.Xml.XmlWriterSettings();
                    settings.Indent = false;
                    settings.NewLineHandling = System.Xml.NewLineHandling.None;
                    settings.Encoding = Encoding.UTF8;

                    // you could use any TextWriter - even a stringwriter for in-memory writing!
                    using (XmlWriter xw = XmlWriter.Create(sw, settings))
                    {
                        // get rid of the xml namespace
                        var ns = new XmlSerializerNamespaces();
                        // Mapping the empty prefix to the empty namespace stops XmlSerializer from
                        // adding xsi and xsd declarations to the root.
                        ns.Add(string.Empty, string.Empty);
                        xs.Serialize(xw, this, ns);
                        return sw.ToString();
                    }
                }
            }

            public static InternalColumnProfilesXML DeserializeFromString(string serializedValue)
            {
                // Throws ArgumentNullException for null and InvalidOperationException for
                // malformed XML; FromUserAttributeString catches both.
                XmlSerializer xs = new XmlSerializer(typeof(InternalColumnProfilesXML));
                using (TextReader reader = new StringReader(serializedValue))
                {
                    InternalColumnProfilesXML result = (InternalColumnProfilesXML)xs.Deserialize(reader);
                    return result;
                }
            }
        }


        /// <summary>
        /// Resulting shape: layouts and folders wrappers holding layout and folder items, plus one
        /// element each for the all-folders, search, recycle bin and recent-items views.
        /// </summary>
        [XmlRoot("columndisplay", Namespace = "")]
        public class InternalColumnDisplayXML
        {
            [XmlArrayItem("layout")] // array elements

            public InternalColumnLayoutState[] layouts;
            [XmlArrayItem("folder")]
            public InternalFolderState[] folders;

            [System.Xml.Serialization.XmlElement(ElementName = "allfolders")]
            public InternalAllFolderState allFoldersState;

            [System.Xml.Serialization.XmlElement(ElementName = "search")]
            public InternalSearchState searchState;

            [System.Xml.Serialization.XmlElement(ElementName = "recyclebin")]
            public InternalRecycleBinState rbState;

            [System.Xml.Serialization.XmlElement(ElementName = "recentitems")]
            public InternalRecentItemsState recentItemsState;

            /// <summary>
            /// Serialize this class.
            /// </summary>
            /// <returns></returns>
            public string Serialize()
            {
                // Same single-line, namespace-free output as InternalColumnProfilesXML.Serialize.
                XmlSerializer xs = new XmlSerializer(typeof(InternalColumnDisplayXML));
                using (var sw = new StringWriter())
                {
                    System.Xml.XmlWriterSettings settings = new System.Xml.XmlWriterSettings();
                    settings.Indent = false;
                    settings.NewLineHandling = System.Xml.NewLineHandling.None;
                    settings.Encoding = Encoding.UTF8;

                    // you could use any TextWriter - even a stringwriter for in-memory writing!
                    using (XmlWriter xw = XmlWriter.Create(sw, settings))
                    {
                        // get rid of the xml namespace
                        var ns = new XmlSerializerNamespaces();
                        ns.Add(string.Empty, string.Empty);
                        xs.Serialize(xw, this, ns);
                        return sw.ToString();
                    }
                }
            }

            public static InternalColumnDisplayXML DeserializeFromString(string serializedValue)
            {
                XmlSerializer xs = new XmlSerializer(typeof(InternalColumnDisplayXML));
                using (TextReader reader = new StringReader(serializedValue))
                {
                    InternalColumnDisplayXML result = (InternalColumnDisplayXML)xs.Deserialize(reader);
                    return result;
                }
            }
        }

        
        #endregion
    }
}
