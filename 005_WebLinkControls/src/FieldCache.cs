using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Data;
using WLConfigUtility;
using Web.Util;

using Logger = WLConfigUtility.Logger;
using LogLevel = WLConfigUtility.WLLogLevel;


namespace WebLinkControls
{
    public class FieldCache
    {
        private readonly object m_fieldDefinitionCacheLock = new object();
        private readonly object m_BasicFieldDefinitionLock = new object();
        private readonly object m_AllTemplatesCacheLock = new object();

        //this holds the template name or ID -> TemplateInfo mapping
        private ConcurrentDictionary<string, TemplateInfo> m_templateCache;

        //this holds the FieldInfo cache, using the following format:
        //Key: "ID:" + field ID
        // or  "Name:" + field name
        //Value: FieldInfo
        private ConcurrentDictionary<string, FieldInfo> m_templateFieldCache;

        //this holds the field ID -> List<String> value list cache, and is internally used in RetrieveListValues
        //note that this contains the list actually used by the template, but the values are actually retrieved in the
        //default locale of that repository.
        private ConcurrentDictionary<int, List<string>> m_templateListValueCache;

        //this holds the template ID -> Array.<FieldID> value list cache, and is only internall used in GetTemplateGroupFields
        //to look up a list of fields with group defined
        private ConcurrentDictionary<int, List<int>> m_templateGroupFieldCache;

        //this hold the current locale
        private string m_localeName;

        //this holds the field ID -> FieldDefinition cache
        public ConcurrentDictionary<int, FieldDefinition> m_fieldDefinitionCache;

        public List<FieldDefinition> m_fieldDefinitionCacheSorted; // uses the same objects as m_fieldDefinitionCache

        //this holds the field ID -> FieldRights (type of FieldInfoRights) cache
        private ConcurrentDictionary<int, FieldRights> m_fieldRightsCache;

        //flag to indicate if the field definition cache is loaded
        //there is no setter, and no function to set it to false, because we're always resetting all the other fields
        //together with this field
        private bool m_fieldDefinitionCacheLoaded;
        private List<BasicFieldDefinition> m_basicFieldDefinitionCache;
        private bool m_basicFieldDefinitionCacheLoaded;
        private ConcurrentDictionary<string, Boolean> m_templateHasDynamicRule;
        private ConcurrentDictionary<string, Boolean> m_templateHasFieldByName;
        private List<WLTemplateInfo> m_allTemplates;

        public FieldCache()
        {
            Reset();
        }
        public void Reset()
        {
            ResetFields();
            ResetTemplates();
        }
        public void ResetTemplates()
        {
            m_allTemplates = null;
            m_templateCache = new ConcurrentDictionary<string, TemplateInfo>();
            m_templateHasDynamicRule = new ConcurrentDictionary<string, Boolean>(StringComparer.OrdinalIgnoreCase);
            m_templateHasFieldByName = new ConcurrentDictionary<string, Boolean>(StringComparer.OrdinalIgnoreCase);
        }

        public void ResetFields()
        {
            m_templateFieldCache = new ConcurrentDictionary<string, FieldInfo>();
            m_templateListValueCache = new ConcurrentDictionary<int, List<string>>();
            m_templateGroupFieldCache = new ConcurrentDictionary<int, List<int>>();
            m_fieldDefinitionCache = new ConcurrentDictionary<int, FieldDefinition>();
            m_fieldDefinitionCacheSorted = new List<FieldDefinition>();
            m_fieldRightsCache = new ConcurrentDictionary<int, FieldRights>();
            m_fieldDefinitionCacheLoaded = false;
            m_localeName = String.Empty;
        }
        /// <summary>
        /// Caches the entire list of Field Definitions
        /// </summary>
        /// <param name="session"></param>
        /// <param name="cancel"></param>
        public void CacheAllFields(WLConnection conn, ref bool cancel)
        {
            if (m_fieldDefinitionCacheLoaded)
            {
                //if the flag is aalready set and we're not localized, then we don't have to do anything
                string locale = conn.Session.GetSessionLocale().LocaleName;
                // Checked once without the lock so the common case, with the same locale, never
                // blocks; it is checked again under the lock because another thread may have
                // updated the locale in between.
                if (String.Equals(locale, m_localeName, StringComparison.OrdinalIgnoreCase))
                    return;
                using (new Web.Util.LockWrapper(m_fieldDefinitionCacheLock))
                {
                    if (String.Equals(locale, m_localeName, StringComparison.OrdinalIgnoreCase))
                        return;
                    try
                    {
                        //if the flag is already set but we're not in the same locale, then we'll have to localize the list
                        FieldDefinition[] fields = m_fieldDefinitionCache.Values.ToArray();
                        //since all cached information IS localized, just setting the flag will cause all localization to happen
                        //in turn, setting the localname to keep track of the that
                    }
                    finally
                    {
                        m_localeName = locale;
                    }
                }
            }
            else
            {
                //after releasing the read lock, aquire the write lock
                using (new Web.Util.LockWrapper(m_fieldDefinitionCacheLock))
                {
                    //at the time it aquires the write lock, two possibilities are: the localized list is updated flag is already set.
                    //in which case we skip all of the caching, -or- we havn't localized
                    if (m_fieldDefinitionCacheLoaded)
                        return;

                    string locale = conn.Session.GetSessionLocale().LocaleName;
                    //in either case we need to do the caching and update the localized problem

                    try
                    {
                        using (LfConnection conn2 = new LfConnection(conn.Session))
                        {
                            conn2.Open();

                            //first query Prop_access_rights table for all of the cached FieldRights
                            using (LfCommand cmd = new LfCommand(@"SELECT prop_id,read_prop,create_prop,edit_prop FROM LF.Prop_access_rights", conn2))
                            {
                                using (LfDataReader g = cmd.ExecuteReader())
                                {
                                    // Cancelling ends the loop early, but the rights read so far
                                    // stay cached.
                                    while (g.Read() && !cancel)
                                    {
                                        int fieldType_id = ((int)g[0]);
                                        int read_prop = ((int)g[1]);
                                        int create_prop = ((int)g[2]);
                                        int edit_prop = ((int)g[3]);

                                        // Every column that is nonzero adds its bit. For example
                                        // read=1, create=0, edit=5 gives Read | Edit.
                                        FieldRights value = 0;
                                        if (read_prop != 0)
                                            value |= (FieldRights.Read);
                                        if (create_prop != 0)
                                            value |= (FieldRights.Create);
                                        if (edit_prop != 0)
                                            value |= (FieldRights.Edit);
                                        CacheFieldRights(fieldType_id, value);
                                    }
                                }
                            }
                        }

                    }
                    catch (Exception ex)
                    {
                        // A failure reading rights is only logged, and the field definitions are
                        // still loaded. GetFieldRights then fills in any missing ids one field at
                        // a time.
                        Logger.WriteLogEntry(ex, LogLevel.Error);
                    }
                    //then go throuch all enumerated Field Infos, 
                    //note that these might not be properly localized yet, so we'll need to do another localized
                    //cache next round when m_fieldInfoCacheLoaded is already set but the locale changes.
                    using (FieldInfoReader g = Field.EnumAll(conn.Session))
                    {
                        // Even if cancel stops this loop, the flag is still set below, so a
                        // partial list stays marked as loaded until Reset is called.
                        while (g.Read() && !cancel)
                        {
                            FieldInfo fieldInfo = (FieldInfo)g.Item;
                            FieldDefinition fd = new FieldDefinition(fieldInfo, conn);
                            m_fieldDefinitionCache[fieldInfo.Id] = fd;
                            m_fieldDefinitionCacheSorted.Add(fd);
                            m_templateFieldCache["ID:" + fieldInfo.Id.ToString()] = fieldInfo;
                            // The same FieldInfo is stored under both key forms so that lookups by
                            // id and by name share one object.
                            m_templateFieldCache["Name:" + fieldInfo.Name] = fieldInfo;
                        }
                    }
                    // Ordinal, case-sensitive sort by name, so for example "Zeta" comes before
                    // "alpha".
                    m_fieldDefinitionCacheSorted.Sort((f1, f2) => { return f1.name.CompareTo(f2.name); });
                    //finally commit everything -- set the flags
                    m_fieldDefinitionCacheLoaded = true;
                    m_localeName = locale;
                }
            }
            //if we're cancelled, leave all of the flags alone.
        }
        /// <summary>
        /// Find out if a template has any dynamic rules associated with it.
        /// This is a somewhat more efficient way than simply retreiving the template and checking it's formrules
        /// </summary>
        /// <param name="session"></param>
        /// <param name="templateName"></param>
        /// <returns></returns>
        public bool RetreiveTemplateHasDynamicRule(Session sess, int templateID, string templateName)
        {
            bool hasDynamicRule = false;
            try
            {
                // An id of 0 means the caller has only the name; looking it up by name also puts
                // the ID: entry in the cache.
                if (templateID == 0)
                {
                    //retreive the template info and properly populate the name/templateID cache
                    TemplateInfo templateInfo = RetrieveTemplate(sess, templateName);
                    templateID = templateInfo.Id;
                }

                // Keys are case-insensitive, but for ids that makes no difference.
                if (m_templateHasDynamicRule.TryGetValue("ID:" + templateID, out hasDynamicRule) == false)
                {
                    TemplateInfo templateInfo = RetrieveTemplate(sess, templateID);
                    hasDynamicRule = templateInfo.HasFormLogicRules();
                    //no thread safety issues, at worst wr'ell be executing the HasFormLogicRules twice for the 'same' template
                    //and we always add a new entry

                    m_templateHasDynamicRule.TryAdd("ID:" + templateID, hasDynamicRule);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, LogLevel.Error);
                //will fall back to return false even thou we don't know yet
            }
            // The result is false both when the template has no rules and when the lookup failed;
            // a failure is not cached, so the next call tries again.
            return hasDynamicRule;
        }
        public TemplateInfo RetrieveTemplate(WLConnection conn, string templateName)
        {
            return RetrieveTemplate(conn.Session, templateName);
        }
        /// <summary>
        /// Retrieve the TemplateInfo of a template in the repository, using the template name for lookup
        /// </summary>
        /// <param name="session"></param>
        /// <param name="templateName"></param>
        /// <returns></returns>
        public TemplateInfo RetrieveTemplate(Session sess, string templateName)
        {
            TemplateInfo templateInfo = null;
            string cacheKey = "Name:" + templateName;
            bool bCacheHit = m_templateCache.TryGetValue(cacheKey, out templateInfo);
            // A cached entry that is no longer connected is fetched again, which also refreshes
            // the ID: key.
            if ((bCacheHit == false) || ((templateInfo != null) && (!templateInfo.IsConnected)))
            {
                templateInfo = Template.GetInfo(templateName, true, sess);
                //since we're anticipating needing TemplateInfo by ID later on, shortcut the process by adding an entry for it as well
                m_templateCache.TryAdd("ID:" + templateInfo.Id, templateInfo);
                //this indicates that cacheKey for WL 11 is formatted without any backslash
                //("Name:" + templateInfo.Name) will not be the same as templateName when templateName contains escape characters ("Jack\'s Template")
                m_templateCache.TryAdd("Name:" + templateInfo.Name, templateInfo);
            }
            return templateInfo;
        }
        /// <summary>
        /// Retrieve the TemplateInfo of a template in the repository, using the template ID for lookup
        /// </summary>
        /// <param name="session"></param>
        /// <param name="templateID"></param>
        /// <returns></returns>
        public TemplateInfo RetrieveTemplate(Session sess, int templateID)
        {
            TemplateInfo templateInfo = null;
            string cachekey = "ID:" + templateID;
            bool bCacheHit = m_templateCache.TryGetValue(cachekey, out templateInfo); ;
            if ((bCacheHit == false) || ((templateInfo != null) && (!templateInfo.IsConnected)))
            {
                //if we don't have it, have to retreive it from the repository
                templateInfo = Template.GetInfo(templateID, true, sess);

                // A null result is cached under the requested id only, so that id keeps returning
                // null until Reset or ResetTemplates is called.
                if (templateInfo != null)
                {
                    m_templateCache["ID:" + templateInfo.Id] = templateInfo;
                    m_templateCache["Name:" + templateInfo.Name] = templateInfo;
                }
                else
                {
                    m_templateCache.TryAdd(cachekey, templateInfo);
                }
            }
            return templateInfo;
        }
        /// <summary>
        /// Retrieve all fields that has its group field be defined
        /// </summary>
        public List<int> GetTemplateGroupFields(Session sess, int templateID)
        {
            List<int> groupFields = null;
            // Cached per template id and never refreshed, so changes to the groups only appear
            // after ResetFields.
            if (m_templateGroupFieldCache.TryGetValue(templateID, out groupFields) == false)
            {
                groupFields = new List<int>();
                TemplateInfo template = RetrieveTemplate(sess, templateID);
                foreach (FieldInfo field in template.Fields)
                {
                    // Only a group id greater than zero counts as belonging to a group.
                    if (template.GetFieldGroupId(field.Name) > 0)
                    {
                        groupFields.Add(field.Id);
                    }
                }
                m_templateGroupFieldCache[templateID] = groupFields;
            }

            return groupFields;
        }

        public string UnescapeTemplateName(string escapedName)
        {
            // The replacements happen in this order. For example "a\\]" first becomes "a\]" and
            // then "a\]" unchanged; doing "\\" first would give "a]".
            return escapedName.Replace(@"\]", "]").Replace(@"\\", @"\");
        }
        /// <summary>
        /// Retrieve information of a field from repository using field ID or name
        /// </summary>
        public FieldInfo RetrieveTemplateField(Session sess, string fieldName)
        {
            FieldInfo fieldInfo = null;
            string cachekey = "Name:" + fieldName;
            // Try to retrieve the field info from cache
            bool bCacheHit = m_templateFieldCache.TryGetValue(cachekey, out fieldInfo);
            // A failed lookup caches null under the requested key, and later calls return that
            // null without asking the repository again.
            if ((bCacheHit == false) || ((fieldInfo != null) && (!fieldInfo.IsConnected)))
            {
                try
                {
                    fieldInfo = Field.GetInfo(fieldName, sess);
                }
                catch (Exception e)
                {
                    Logger.WriteLogEntry(e, LogLevel.Error);
                }
                if (fieldInfo != null)
                {
                    m_templateFieldCache["ID:" + fieldInfo.Id] = fieldInfo;
                    m_templateFieldCache["Name:" + fieldInfo.Name] = fieldInfo;
                }
                else
                {
                    m_templateFieldCache[cachekey] = fieldInfo;
                }
            }

            return fieldInfo;
        }
        public FieldInfo RetrieveTemplateField(Session sess, int ID)
        {
            FieldInfo fieldInfo = null;
            string cachekey = "ID:" + ID.ToString();
            // Try to retrieve the field info from cache
            bool bCacheHit = m_templateFieldCache.TryGetValue(cachekey, out fieldInfo);
            if ((bCacheHit == false) || ((fieldInfo != null) && (!fieldInfo.IsConnected)))
            {
                try
                {
                    fieldInfo = Field.GetInfo(ID, sess);
                }
                catch (Exception e)
                {
                    Logger.WriteLogEntry(e, LogLevel.Error);
                }
                if (fieldInfo != null)
                {
                    m_templateFieldCache["ID:" + fieldInfo.Id] = fieldInfo;
                    m_templateFieldCache["Name:" + fieldInfo.Name] = fieldInfo;
                }
                else
                {
                    m_templateFieldCache[cachekey] = fieldInfo;
                }
            }

            return fieldInfo;
        }
        /// <summary>
        /// Gets a list of field values.  Uses a local cache to avoid repeatedly calling Field.GetItemList()
        /// </summary>
        /// <param name="field"></param>
        /// <returns></returns>
        public List<string> RetrieveListValues(FieldInfo field)
        {
            List<string> values = null;
            // Lists are cached per field id, whatever locale the session uses.
            if (m_templateListValueCache.TryGetValue(field.Id, out values))
            {
                return values;
            }
            values = new List<string>();
            // Fields that are not list fields cache an empty list, so they are not checked again.
            if (field.FieldType == FieldType.List)
                values = field.GetItemList();
            m_templateListValueCache[field.Id] = values;
            return values;
        }
        public List<WLTemplateInfo> GetAllTemplates(Session session)
        {
            List<WLTemplateInfo> templates;
            using (new LockWrapper(m_AllTemplatesCacheLock))
            {
                // Loaded once and kept until ResetTemplates is called. A null id is stored as -1
                // and a null name or color as an empty string.
                if (m_allTemplates == null)
                {
                    m_allTemplates = new List<WLTemplateInfo>();

                    using (LfConnection templateConn = new LfConnection(session))
                    {
                        templateConn.Open();

                        string commandText = string.Format("select pset_id,pset_name,pset_color from lf.pset");

                        using (LfCommand command = new LfCommand(commandText, templateConn))
                        {
                            using (LfDataReader reader = command.ExecuteReader())
                            {
                                if (reader.HasRows)
                                {
                                    while (reader.Read())
                                    {
                                        int templateId = reader.IsDBNull(0) ? -1 : reader.GetInt32(0);
                                        string templateName = reader.IsDBNull(1) ? "" : reader.GetString(1);
                                        string templateColor = reader.IsDBNull(2) ? "" : reader.GetString(2);
                                        m_allTemplates.Add(new WLTemplateInfo(templateId, templateName, templateColor));
                                    }
                                }
                            }
                        }
                    }
                    // Sorted once here, under the lock, on the shared list that all callers
                    // receive. It is case-insensitive.
                    m_allTemplates.Sort((x, y) => String.Compare(x.name, y.name, true));
                }
                templates = m_allTemplates;
            }

            return templates;
        }
        public FieldRights GetFieldRights(FieldInfo field)
        {
            // A rights value cached from the bulk table read is used in place of
            // GetEffectiveRights.
            if (!m_fieldRightsCache.ContainsKey(field.Id))
                m_fieldRightsCache[field.Id] = field.GetEffectiveRights();

            return m_fieldRightsCache[field.Id];
        }
        public void CacheFieldRights(int fieldId, FieldRights fieldRights)
        {
            m_fieldRightsCache[fieldId] = fieldRights;
        }
    }
}
