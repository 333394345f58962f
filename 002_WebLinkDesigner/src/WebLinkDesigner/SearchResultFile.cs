/*
 * Holds one configured search-result module with its type-specific options and writes them as a
 * DisplayEntry element with an Options child. The options object can be a typed options class or a
 * Dictionary<string, object>; serialization turns a dictionary into the typed class for the
 * entry's module type before writing. Each options class has a defaults constructor, a dictionary
 * constructor that reads named keys, and a ToXml that emits the same attribute names, so ToXml
 * output can be read back through PopulateOptionsFromXml.
 */
using System;
using System.Collections.Generic;
using System.Security;
using System.Xml.XPath;

namespace WebLinkDesigner
{
    [Serializable]
    public class DisplayEntry
    {
        public string name { get; set; }
        public DisplayTypeEnum displayMode { get; set; }
        public ModuleTypeEnum moduleType { get; set; }
        /// <summary>
        /// Kept as object so it can hold either a typed options class or a raw dictionary; which
        /// one depends on how the entry was created.
        /// </summary>
        public object options { get; set; }

        public DisplayEntry()
        { }

        public DisplayEntry(ModuleTypeEnum moduleID, string displayName, DisplayTypeEnum displayMode)
        {
            moduleType = moduleID;
            name = displayName;
            this.displayMode = displayMode;
        }

        /// <summary>
        /// Name is XML-escaped, so a quote or angle bracket in it keeps the XML well formed.
        /// </summary>
        public string ToXml()
        {
            return string.Format("<DisplayEntry Name=\"{0}\" DisplayMode=\"{1}\" ModuleType=\"{2}\">{3}</DisplayEntry>",
                SecurityElement.Escape(name), this.displayMode, moduleType, this.SerializeOptions());
        }

        public void PopulateOptionsFromXml(XPathNavigator nav)
        {
            Dictionary<string, object> optionsValues = new Dictionary<string, object>();
            XPathNodeIterator iterator = nav.Select("Options");
            // Only the first Options child is read; when there is none, the dictionary stays empty
            // and the typed options below get no values from the file.
            if (iterator != null && iterator.Current != null && iterator.MoveNext())
            {
                XPathNavigator options = iterator.Current.Clone();
                options.MoveToFirstAttribute();

                // Each attribute's name and string value go in unchanged; the options constructors
                // convert those strings to bool or uint.
                optionsValues.Add(options.Name, options.Value);

                while (options.MoveToNextAttribute())
                {
                    optionsValues.Add(options.Name, options.Value);
                }
            }

            // Attribute values arrive as strings, so for the five listed module types options
            // becomes a typed class here, replacing whatever the factory set.
            switch (moduleType)
            {
                case ModuleTypeEnum.CONTEXT_HITS:
                    options = new ContextHitsDisplayEntryOptions(optionsValues);
                    break;
                case ModuleTypeEnum.METADATA:
                    options = new MetadataDisplayEntryOptions(optionsValues);
                    break;
                case ModuleTypeEnum.THUMBNAILS:
                    options = new ThumbnailDisplayEntryOptions(optionsValues);
                    break;
                case ModuleTypeEnum.ENTRY_PROPERTIES:
                    options = new EntryPropertiesDisplayEntryOptions(optionsValues);
                    break;
                case ModuleTypeEnum.USER_DEFINED:
                    options = new UserPropertiesDisplayEntryOptions(optionsValues);
                    break;
            }
        }

        /// <summary>
        /// SerializeOptions accepts options as a Dictionary&lt;string, object&gt;, as sent by a
        /// client, or as the typed object set by PopulateOptionsFromXml or the factory.
        /// </summary>
        private string SerializeOptions()
        {
            // A typed options object is written directly; otherwise options is cast to
            // Dictionary<string, object>, which throws InvalidCastException for any other type. A
            // module type outside the switch writes no Options element.
            switch (moduleType)
            {
                case ModuleTypeEnum.CONTEXT_HITS:
                    return (options as ContextHitsDisplayEntryOptions ?? new ContextHitsDisplayEntryOptions((Dictionary<string, object>)options)).ToXml();
                case ModuleTypeEnum.METADATA:
                    return (options as MetadataDisplayEntryOptions ?? new MetadataDisplayEntryOptions((Dictionary<string, object>)options)).ToXml();
                case ModuleTypeEnum.THUMBNAILS:
                    return (options as ThumbnailDisplayEntryOptions ?? new ThumbnailDisplayEntryOptions((Dictionary<string, object>)options)).ToXml();
                case ModuleTypeEnum.ENTRY_PROPERTIES:
                    return (options as EntryPropertiesDisplayEntryOptions ?? new EntryPropertiesDisplayEntryOptions((Dictionary<string, object>)options)).ToXml();
                case ModuleTypeEnum.USER_DEFINED:
                    return (options as UserPropertiesDisplayEntryOptions ?? new UserPropertiesDisplayEntryOptions((Dictionary<string, object>)options)).ToXml();
                default:
                    return "";
            }
        }
    }

    [Serializable]
    public class ContextHitsDisplayEntryOptions
    {
        public bool ShowThumbnail { get; set; }
        public uint MaximumListSize { get; set; }

        public ContextHitsDisplayEntryOptions()
        {
            this.ShowThumbnail = false;
            this.MaximumListSize = 5;
        }

        /// <summary>
        /// Keys missing from the dictionary leave the C# defaults, false and 0, not the defaults of
        /// the parameterless constructor; a dictionary without MaximumListSize gives 0 rather than
        /// 5.
        /// </summary>
        public ContextHitsDisplayEntryOptions(Dictionary<string, object> dict)
        {
            object obj;

            if (dict.TryGetValue(@"ShowThumbnail", out obj))
            {
                this.ShowThumbnail = Convert.ToBoolean(obj);
            }

            if (dict.TryGetValue(@"MaximumListSize", out obj))
            {
                // Convert.ToUInt32 throws OverflowException for a negative number and
                // FormatException for non-numeric text.
                this.MaximumListSize = Convert.ToUInt32(obj);
            }
        }

        public string ToXml()
        {
            // Booleans are written as lowercase true or false, and Convert.ToBoolean reads these
            // back when the file is loaded.
            return string.Format("<Options ShowThumbnail=\"{0}\" MaximumListSize=\"{1}\" />",
                ShowThumbnail ? "true" : "false", MaximumListSize);
        }
    }

    [Serializable]
    public class ThumbnailDisplayEntryOptions
    {
        public uint MaximumListSize { get; set; }

        public ThumbnailDisplayEntryOptions()
        {
            this.MaximumListSize = 5;
        }

        /// <summary>
        /// Same rule as for context hits: no MaximumListSize key gives 0.
        /// </summary>
        public ThumbnailDisplayEntryOptions(Dictionary<string, object> dict)
        {
            object obj;

            if (dict.TryGetValue(@"MaximumListSize", out obj))
            {
                this.MaximumListSize = Convert.ToUInt32(obj);
            }
        }

        public string ToXml()
        {
            return string.Format("<Options MaximumListSize=\"{0}\" />", MaximumListSize);
        }
    }

    [Serializable]
    public class MetadataDisplayEntryOptions
    {
        public bool ShowFieldsAsList { get; set; }
        public bool ShowEmptyFields { get; set; }

        public MetadataDisplayEntryOptions()
        {
            this.ShowFieldsAsList = false;
            this.ShowEmptyFields = false;
        }

        public MetadataDisplayEntryOptions(Dictionary<string, object> dict)
        {
            object obj;

            if (dict.TryGetValue(@"ShowFieldsAsList", out obj))
            {
                this.ShowFieldsAsList = Convert.ToBoolean(obj);
            }

            if (dict.TryGetValue(@"ShowEmptyFields", out obj))
            {
                this.ShowEmptyFields = Convert.ToBoolean(obj);
            }
        }

        public string ToXml()
        {
            return string.Format("<Options ShowFieldsAsList=\"{0}\" ShowEmptyFields=\"{1}\" />",
                ShowFieldsAsList ? "true" : "false", ShowEmptyFields ? "true" : "false");
        }
    }

    [Serializable]
    public class EntryPropertiesDisplayEntryOptions
    {
        public string ShowList;

        public EntryPropertiesDisplayEntryOptions()
        {
            // Joined, the default list is the string "4,3,0,1"; SearchResultXSLTGenerator maps
            // those numbers to column types.
            List<int> showList = new List<int>(new int[] { 4/*templateName*/, 3/*lastModified*/, 0/*pageCount*/, 1/*fileSize*/ });
            ShowList = string.Join(",", showList);
        }

        /// <summary>
        /// Unlike the other options classes, this constructor chains to the defaults constructor,
        /// so a dictionary without ShowList keeps "4,3,0,1".
        /// </summary>
        public EntryPropertiesDisplayEntryOptions(Dictionary<string, object> dict) : this()
        {
            object obj;

            if (dict.TryGetValue(@"ShowList", out obj))
            {
                // This is a direct cast, so a ShowList value that is not a string throws
                // InvalidCastException.
                this.ShowList = (string)obj;
            }
        }

        public string ToXml()
        {
            return string.Format("<Options ShowList=\"{0}\" />", ShowList);
        }
    }

    [Serializable]
    public class UserPropertiesDisplayEntryOptions
    {
        public bool ShowPropertiesAsList { get; set; }
        public bool ShowEmptyProperties { get; set; }

        public UserPropertiesDisplayEntryOptions()
        {
            this.ShowPropertiesAsList = false;
            this.ShowEmptyProperties = false;
        }

        /// <summary>
        /// As with the other dictionary constructors, a missing key leaves the property false.
        /// </summary>
        public UserPropertiesDisplayEntryOptions(Dictionary<string, object> dict)
        {
            object obj;

            if (dict.TryGetValue(@"ShowPropertiesAsList", out obj))
            {
                this.ShowPropertiesAsList = Convert.ToBoolean(obj);
            }

            if (dict.TryGetValue(@"ShowEmptyProperties", out obj))
            {
                this.ShowEmptyProperties = Convert.ToBoolean(obj);
            }
        }
        public string ToXml()
        {
            return string.Format("<Options ShowPropertiesAsList=\"{0}\" ShowEmptyProperties=\"{1}\" />",
                ShowPropertiesAsList ? "true" : "false", ShowEmptyProperties ? "true" : "false");
        }
    }


}
