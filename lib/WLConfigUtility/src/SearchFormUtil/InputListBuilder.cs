/*
 * Builds the (display text, value) choices of a search-form list input from a repository session.
 * The first overload chooses by basic search type: a fixed set of entry-type letters, or the
 * templates, readable volumes, authorized tags or relationship labels it enumerates, disposing
 * each reader when done. The second resolves a field bind value to a list field's items and
 * reports that field's default value. Every item uses the same string as its text and its value,
 * except the entry-type letters.
 */
using System;
using System.Collections.Generic;
using Obnevio.RepositoryAccess;

namespace WLConfigUtility.SearchFormUtil
{
    /// <summary>
    /// The choices of a search-form list input that takes its items from the repository: the
    /// items of a basic search (entry types, templates, volumes, tags, relationships) or of a list
    /// field. Each item is (display text, value).
    /// </summary>
    public static class InputListBuilder
    {
        public static List<KeyValuePair<string, string>> GetDefaultList(BasicSearchType searchType, Session session)
        {
            List<KeyValuePair<string, string>> items = new List<KeyValuePair<string, string>>();
            // Only five search types have items; any other, such as Name or FileSize, returns an
            // empty list. Alias names with the same value, such as Relationships, reach the same
            // case.
            switch (searchType)
            {
                case BasicSearchType.EntryType:
                    // the entry-type letters of the search syntax
                    items.Add(new KeyValuePair<string, string>("Documents", "D"));
                    items.Add(new KeyValuePair<string, string>("Folders", "F"));
                    items.Add(new KeyValuePair<string, string>("Shortcuts", "S"));
                    break;
                case BasicSearchType.Template:
                    using (TemplateInfoReader reader = Template.EnumAll(session))
                    {
                        foreach (ITemplateInfo template in reader)
                        {
                            items.Add(new KeyValuePair<string, string>(((TemplateInfo)template).Name, ((TemplateInfo)template).Name));
                        }
                    }
                    break;
                case BasicSearchType.Volume:
                    using (VolumeInfoReader reader = Volume.EnumAll(session))
                    {
                        foreach (VolumeInfo volume in reader)
                        {
                            // Volumes whose effective rights lack VolumeRead are left out.
                            if (volume.GetEffectiveRights().HasFlag(VolumeRights.VolumeRead))
                            {
                                items.Add(new KeyValuePair<string, string>(volume.Name, volume.Name));
                            }
                        }
                    }
                    break;
                case BasicSearchType.Tags:
                    // Uses EnumAuthorized, unlike the other cases, which use EnumAll.
                    using (TagInfoReader reader = Tag.EnumAuthorized(session))
                    {
                        foreach (ITagInfo tag in reader)
                        {
                            items.Add(new KeyValuePair<string, string>(((TagInfo)tag).Name, ((TagInfo)tag).Name));
                        }
                    }
                    break;
                case BasicSearchType.Relationship:
                    using (EntryLinkTypeInfoReader reader = EntryLinkType.EnumAll(session))
                    {
                        foreach (IEntryLinkTypeInfo linkTypeObject in reader)
                        {
                            EntryLinkTypeInfo linkType = (EntryLinkTypeInfo)linkTypeObject;
                            items.Add(new KeyValuePair<string, string>(linkType.SourceLabel, linkType.SourceLabel));
                            // Both labels of a link type are offered; when they are equal by
                            // ordinal, case-sensitive comparison, only one item is added. Labels
                            // repeated across different link types are not merged.
                            if (!linkType.SourceLabel.Equals(linkType.TargetLabel))
                            {
                                items.Add(new KeyValuePair<string, string>(linkType.TargetLabel, linkType.TargetLabel));
                            }
                        }
                    }
                    break;
            }
            return items;
        }

        /// <summary>
        /// The items of a list field named by a bind value ("Field:[name]" or the name);
        /// defaultValueName is the field's default value, or "" when it has none.
        /// </summary>
        public static List<KeyValuePair<string, string>> GetDefaultList(string bindValue, Session session, out string defaultValueName)
        {
            string name = bindValue;
            // Strips the Field:[...] wrapper: "Field:[Invoice No]" has length 18, so Substring(7,
            // 10) gives "Invoice No"; a bare name passes unchanged. A null bindValue throws here.
            if (name.StartsWith("Field:[", StringComparison.Ordinal) && name.EndsWith("]", StringComparison.Ordinal))
            {
                name = name.Substring(7, name.Length - 8);
            }
            FieldInfo field = Field.GetInfo(name, session);
            List<KeyValuePair<string, string>> items = new List<KeyValuePair<string, string>>();
            // Set before the type check, so a field that is not a list still reports its default
            // value while returning no items.
            defaultValueName = field.DefaultValue == null ? string.Empty : field.DefaultValue.ToString();
            if (field.FieldType == FieldType.List)
            {
                foreach (string item in field.GetItemList())
                {
                    items.Add(new KeyValuePair<string, string>(item, item));
                }
            }
            return items;
        }
    }
}
