/*
 * Backs the search page's script-callable methods. It lists the fields, templates, tags, entry
 * link types, review cycles, locations and volumes used to build a query, runs searches, pages
 * through their result listings and formats context hits. Each web method takes a repository name
 * and gets a WLConnection from GetConnection; that connection holds the shared per-session state
 * used here (ActiveSearchListing and its lock, OpenSearchCache, OpenEntries, FieldCache,
 * SettingsCache). GetSearchListing hands off to GetSearchListingAux, which gets or runs the Search
 * through RetrieveSearch and reuses the stored listing when the same search UUID comes back.
 * Otherwise it builds sort and display columns, creates a new listing and stores it on
 * ActiveSearchListing under the lock. GetSearchListingIds reads that stored listing's Params, so a
 * listing must already have been built on the same connection.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Web;
using System.Web.Services;
using System.Xml;
using System.Xml.XPath;
using WebLinkControls.HttpHandlers;
using WebLinkControls.Media;
using Web.Util;
using Util;
using WebLinkCommon;
using WLConfigUtility;
using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Data;
using Obnevio.RepositoryAccess.Records;
using Obnevio.WebAccess.Common.Util;
using Obnevio.RepositoryAccess.Constants;

namespace WebLinkControls
{
    /// <summary>
    /// Instances hold a loaded string table and the search cache lifetime;
    /// hasLoggedFileNotFoundException is static, so every instance shares it. Methods marked
    /// WLWebMethod are the entry points called from script; the rest are helpers that take an
    /// already resolved WLConnection.
    /// </summary>
    internal class SearchService : BaseIHttpHandlerClass
    {
        /// <summary>
        /// Supplies localized column names and labels to EntrySorter and getEntryProperties;
        /// IsColumnType reloads it if it is not yet loaded.
        /// </summary>
        private Internationalizer strings = new Internationalizer();
        /// <summary>
        /// Static, so the missing search-results configuration file is logged once for all
        /// instances rather than on every search request.
        /// </summary>
        private static bool hasLoggedFileNotFoundException;
        /// <summary>
        /// Passed as the lifetime argument to both OpenSearchCache.AddSearch and
        /// RetrieveCachedSearch, so cached searches are stored and looked up with the same value.
        /// </summary>
        private int searchExpiration = 30;

        /// <summary>
        /// Initializes a new instance of the <see cref="SearchService"/> class.
        /// </summary>
        public SearchService()
        {
            // Loaded at construction so that the first call to
            // EntrySorter.GetColumnNameWithSessionLang or getEntryProperties already has strings
            // to read.
            strings.LoadStrings();
        }

        #region Used by JavaScript (web method)

        /// <summary>
        /// Gets the fields.
        /// </summary>
        [WLWebMethod]
        public FieldData GetFields(string repoName)
        {
            var conn = GetConnection(repoName);
            var fields = new FieldData();
            // retrieveFieldsFromCache logs and rethrows, so unlike the other list methods a
            // failure here reaches the script caller instead of returning empty arrays.
            fields = retrieveFieldsFromCache(conn);

            return fields;
        }
        
        /// <summary>
        /// Gets the templates.
        /// </summary>
        [WLWebMethod]
        public TemplateData GetTemplates(string repoName)
        {
            var conn = GetConnection(repoName);

            var templateData = new TemplateData();
            var templateList = new List<string>();
            var templateNameList = new List<string>();
            var templateIdList = new List<int>();

            // Errors are logged and swallowed, so the caller gets whatever lists were filled
            // before the failure, which may be empty.
            try
            {
                var cache = new FieldCache();

                var templates = cache.GetAllTemplates(conn.Session);
                foreach (var template in templates)
                {
                    // Three parallel lists are kept at the same position for each template:
                    // internal name, display name and id. The script side pairs them by index.
                    templateList.Add(template.name);
                    // Convert to display name
                    string templateName = template.name;
                    // When GetDisplayName returns null, the raw template name is used as the
                    // display name. So templateDisplayNames always has an entry for each template
                    // that reached this point.
                    var displayName = FolderListingService.GetDisplayName(template.name, conn, conn.GetTemplateProperties(conn));
                    if (displayName != null)
                    {
                        templateName = displayName;
                    }
                    templateNameList.Add(templateName);

                    templateIdList.Add(template.id);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }

            templateData.templateData = templateList.ToArray();
            templateData.templateIds = templateIdList.ToArray();
            templateData.templateDisplayNames = templateNameList.ToArray();
            return templateData;
        }

        /// <summary>
        /// Check if the user has rights to the search module
        /// </summary>
        /// <param name="repoName">The selected repository</param>
        /// <returns>true if the user has search rights</returns>
        [WLWebMethod]
        public bool HasSearchRights(string repoName)
        {
            var conn = GetConnection(repoName);

            // The PermitQuickSearch feature right alone decides the result; no other right is
            // checked.
            if (conn.Session.HasAllFeatureRights(FeatureRights.PermitQuickSearch))
                return true;
            else
                return false;
        }

        /// <summary>
        /// Retrieves the fields from cache.
        /// </summary>
        /// <returns>FieldData with all field names</returns>
        public FieldData retrieveFieldsFromCache(WLConnection conn)
        {
            // fromCache is only handed to CacheAllFields by reference; nothing later in this
            // method reads it.
            bool fromCache = false;
            var temp = new FieldData();
            var templateList = new List<string>();
            var templateNameList = new List<string>();
            var typeList = new List<int>();
            var templateIdList = new List<int>();
            // indexedList and fieldGroupIds are filled directly on the result object, while the
            // other per-field values are gathered in local lists and turned into arrays after the
            // loop.
            temp.indexedList = new List<bool>();
            temp.fieldGroupIds = new List<int>();

            try
            {
                var cache = new FieldCache();
                cache.CacheAllFields(conn, ref fromCache);

                int i = 0;
                // Walks the sorted field definitions. Position i in fieldData, fieldDisplayNames,
                // fTypes, fieldIDs, indexedList and fieldGroupIds always describes the same field.
                // For example, if the third sorted field is named "Invoice" with id 12, then
                // fieldData[2] is "Invoice" and fieldIDs[2] is 12.
                foreach (var thisData in cache.m_fieldDefinitionCacheSorted)
                {
                    var val = thisData;
                    templateList.Add(val.name);
                    // Get field display name
                    string fieldName = val.name;
                    var displayName = FolderListingService.GetDisplayName(fieldName, conn, conn.GetFieldProperties(conn));
                    if (displayName != null)
                    {
                        fieldName = displayName;
                    }
                    templateNameList.Add(fieldName);
                    int type = val.type;
                    typeList.Add(type);
                    templateIdList.Add(val.id);
                    temp.indexedList.Add(val.isIndexed);
                    temp.fieldGroupIds.Add(val.groupId);
                    i++;
                }

                // The arrays are assigned only when the whole loop finishes; on a failure the
                // catch rethrows and no partly built FieldData is returned.
                temp.fieldData = templateList.ToArray();
                temp.fieldDisplayNames = templateNameList.ToArray();
                temp.fTypes = typeList.ToArray();
                temp.fieldIDs = templateIdList.ToArray();
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                // throw; keeps the original stack trace after the error has been logged.
                throw;
            }

            return temp;
        }

        /// <summary>
        /// Retrieves a field's list values.
        /// </summary>
        [WLWebMethod]
        public ListFieldData GetFieldListValues(string repoName, int index)
        {
            try
            {
                var fromCache = false;
                var conn = GetConnection(repoName);
                var temp = new FieldCache();

                // Makes sure the field definitions are loaded into this FieldCache before the
                // indexed lookup below.
                temp.CacheAllFields(conn, ref fromCache);

                // index is passed straight to the m_fieldDefinitionCache indexer with no check.
                // Any exception from that lookup, or from casting a non-string defaultValue to
                // string, goes to the catch and is rethrown.
                var fieldDefinition = temp.m_fieldDefinitionCache[index];
                var retVal = new ListFieldData
                {
                    fieldValues = fieldDefinition.listValues,
                    defaultValue = (string)fieldDefinition.defaultValue
                };

                return retVal;
            }
            catch (Exception exception)
            {
                throw exception;
            }
        }

        /// <summary>
        /// Retrieves the template fields.
        /// </summary>
        [WLWebMethod]
        public FieldData RetrieveTemplateFields(string repoName, string templateName)
        {
            // Builds per-field data for one template. It returns parallel arrays of names, display
            // names, types and ids, the static or dynamic list options for each field, and, for
            // each field, the ids of the fields its form logic rules depend on.
            var conn = GetConnection(repoName);
            var templateList = new List<string>();
            var templateNameList = new List<string>();
            var typeList = new List<int>();
            var temp = new FieldData();
            var idList = new List<int>();
            var indexedList = new List<List<int>>();
            var cache = new FieldCache();

            try
            {
                var template = cache.RetrieveTemplate(conn.Session, templateName);
                Obnevio.RepositoryAccess.FieldInfo[] fields = template.Fields;
                // One option list per template field, indexed by the same counter i as the other
                // parallel lists, so listFieldArray[i] always belongs to fields[i].
                temp.listFieldArray = new List<string>[fields.Length];
                temp.fieldGroupIds = new List<int>();
                temp.indexedList = new List<bool>();

                int i = 0;

                // Allows efficient lookup of existence
                var fieldIDsOfRulesWithVariables = template
                    .GetFormLogicRules()
                    .Select(formLogicRule => formLogicRule.FieldId)
                    .ToHashSet();

                // Each pass adds exactly one entry to every parallel list, including
                // childrenArray, so all of them end up with fields.Length entries.
                foreach (Obnevio.RepositoryAccess.FieldInfo f in fields)
                {
                    List<int> childIndexList = new List<int>();
                    templateList.Add(f.Name);
                    // Get field display name
                    string fieldName = f.Name;
                    var displayName = FolderListingService.GetDisplayName(fieldName, conn, conn.GetFieldProperties(conn));
                    if (displayName != null)
                    {
                        fieldName = displayName;
                    }
                    templateNameList.Add(fieldName);
                    int type = (int)f.FieldType;
                    typeList.Add(type);
                    idList.Add(f.Id);
                    // The option list is created empty first. List fields without a form logic
                    // rule get their static items here. Fields that have a rule are left empty on
                    // purpose so that the dynamic lookup below fills them instead.
                    temp.listFieldArray[i] = new List<string>();
                    // If field type is a List, get values
                    if (type == (int)Obnevio.RepositoryAccess.FieldType.List
                        && !fieldIDsOfRulesWithVariables.Contains(f.Id))
                    {
                        var items = f.GetItemList();
                        foreach (var option in items)
                        {
                            temp.listFieldArray[i].Add(option);
                        }
                    }
                    // The group id comes from the template by field name, not from the field
                    // object.
                    int fieldGroupId = template.GetFieldGroupId(f.Name);
                    temp.fieldGroupIds.Add(fieldGroupId);

                    temp.indexedList.Add(f.IsIndexed);

                    // If there were no values, check if field is list form field
                    if (temp.listFieldArray[i].Count == 0)
                    {
                        // Dynamic options are evaluated against a value set made only of each
                        // template field's default value, because no user input exists yet. For a
                        // field with no matching rule, GetFormFieldOptions returns an empty list,
                        // so the entry stays empty.
                        var fieldData = new FieldValueCollection();

                        // Add default field values
                        foreach (var val in template.Fields)
                        {
                            var temp2 = val.DefaultValue;
                            fieldData[val.Name] = temp2;
                        }

                        temp.listFieldArray[i].AddRange(GetFormFieldOptions(template, f.Id, conn, fieldData));
                    }

                    // Collects, for this field, the related fields reported by each of its rules
                    // with the IsDependentOn relationship. The script side reads childrenArray[i]
                    // to know which fields must refresh field i's options when they change.
                    var rulesForField = template.GetFormLogicRules()
                        .Where(formLogicRule => f.Id == formLogicRule.FieldId)
                        .Cast<FormLogicRuleInfo>();
                    foreach (var val in rulesForField)
                    {
                        childIndexList.AddRange(val.GetRelatedFields(FormLogicRuleRelationship.IsDependentOn));
                    }
                    indexedList.Add(childIndexList);

                    i++;
                }
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                throw;
            }


            // These arrays are set only after the try succeeds; a failure was already rethrown
            // above.
            temp.fTypes = typeList.ToArray();
            temp.fieldData = templateList.ToArray();
            temp.fieldDisplayNames = templateNameList.ToArray();
            temp.fieldIDs = idList.ToArray();
            temp.childrenArray = indexedList;
            return temp;
        }

        /// <summary>
        /// Returns the options of one dynamic field. It reads every form logic rule whose FieldId
        /// matches, asks ReadRuleValues for the rule's values given fieldData, and falls back to
        /// GetAllDynamicValuesByRule when nothing has been gathered yet. Results from several
        /// matching rules are concatenated in rule order.
        /// </summary>
        private List<string> GetFormFieldOptions(
            TemplateInfo selectedTemplate,
            int fieldId,
            WLConnection conn,
            FieldValueCollection fieldData)
        {
            List<string> options = new List<string>();

            var userSettings = conn.SettingsCache.GetUserSettings(conn);
            // MaxDropDownLength takes priority; MaxDynamicFieldResults is read only when the first
            // setting is null or empty.
            var maxDropdownLength = userSettings["[Settings]MaxDropDownLength"];
            if (string.IsNullOrEmpty(maxDropdownLength))
            {
                maxDropdownLength = userSettings["[Settings]MaxDynamicFieldResults"];
            }
            // int.MaxValue is the fallback passed to GetIntValue, so with no usable setting the
            // readers below are effectively uncapped.
            int maxResults = StringUtil.GetIntValue(maxDropdownLength, int.MaxValue);

            var formLogicRules = selectedTemplate.GetFormLogicRules()
                .Select(r => (FormLogicRuleInfo)r)
                .ToArray();
            foreach (var rule in formLogicRules)
            {
                if (fieldId == rule.FieldId)
                {
                    List<string> listValues;
                    try
                    {
                        // A failing rule is skipped with continue, so later matching rules are
                        // still tried.
                        listValues = ReadRuleValues(rule, fieldData, maxResults);
                    }
                    catch (Exception)
                    {
                        // When the dynamic field comes from another template 
                        // and a DMSDataException (You do not have sufficient access right for this exception)
                        // or other exception occurred, we just need to ignore it and carry on with the next field
                        continue;
                    }

                    options.AddRange(listValues);
                    // The fallback runs only while the combined options list is still empty. For
                    // example, if the first rule yields nothing, the unfiltered values of its
                    // bound column are loaded; once any rule has added values, later empty rules
                    // no longer trigger the fallback.
                    if (!options.Any())
                    {
                        options.AddRange(GetAllDynamicValuesByRule(rule, conn, maxResults));
                    }
                }
            }

            return options;
        }

        /// <summary>
        /// Retrieves field options for click evet when a field that triggers a list field is changed
        /// </summary>
        [WLWebMethod]
        public List<string> GetFieldDynamicValues(string templateName, int fieldId, string repoName, string[] fieldValues)
        {
            WLConnection conn = GetConnection(repoName);
            FieldCache cache = new FieldCache();
            var template = cache.RetrieveTemplate(conn.Session, templateName);
            var fieldData = new FieldValueCollection();

            int i = 0;

            foreach (var f in template.Fields)
            {
                if (fieldValues[i] != null)
                {
                    var temp = fieldValues[i];
                    fieldData[f.Name] = temp;
                }
                else
                {
                    var temp = f.DefaultValue;
                    fieldData[f.Name] = temp;
                }
                i++;
            }

            return GetFormFieldOptions(template, fieldId, conn, fieldData);
        }

		/// <summary>
		/// Loads every distinct value of the rule's bound column from its external table, without
		/// any filter from other fields. It is used as the fallback when the rule-driven read
		/// returned nothing.
		/// </summary>
		private List<string> GetAllDynamicValuesByRule(FormLogicRuleInfo rule, WLConnection conn, int dynamicFieldLimit)
        {
            var returnVal = new List<string>();

            // The external table's name is resolved through the session from the rule's
            // BoundTable, then used as the table part of the query.
            string tableName = LfExternalTable.GetInfo(rule.BoundTable, conn.Session).ObnevioName;
            string boundColumnName = rule.BoundColumn;
            string sortColumnName = rule.SortColumn;

            SortDirection sortDirection = rule.SortDirection;

            // Identifiers are wrapped in double quotes, and any embedded double quote is doubled.
            // For example, a column named a"b becomes "a""b" in the SELECT, inside the LFE schema.
            string command = string.Format("SELECT DISTINCT \"{0}\" from LFE.\"{1}\"", boundColumnName?.Replace("\"", "\"\""), tableName?.Replace("\"", "\"\""));

            sortColumnName = sortColumnName?.Replace("\"", "\"\"");

            if (!string.IsNullOrEmpty(sortColumnName))
            {
                command += string.Format(" ORDER BY \"{0}\"", sortColumnName);
            }

            // DESC is appended whenever the rule's direction is Descending.
            if (sortDirection == SortDirection.Descending)
            {
                command += " DESC";
            }

            try
            {
                // The query runs on a separate LfConnection built from the session and disposed
                // with its reader.
                using (var selectSymbolConn = new LfConnection(conn.Session))
                {
                    LfCommand selectDB = new LfCommand(command, selectSymbolConn);
                    using (var reader = selectDB.ExecuteReader())
                    {
                        int i = 0;
                        // Stops at dynamicFieldLimit values or at the end of the rows. Null values
                        // are skipped and do not count toward the limit, and trailing whitespace
                        // is trimmed from each value.
                        while (reader.Read() && i < dynamicFieldLimit)
                        {
                            if (reader != null && (!reader.IsDBNull(0)))
                            {
                                string curStr = reader.GetString(0);
                                returnVal.Add(curStr.TrimEnd());
                                i++;
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
                // When the dynamic field comes from another template 
                // and a ObnevioDatabaseException (You do not have sufficient access right for this exception)
                // or other exception occurred, we just need to ignore it and carry on with the next field
            }

            // Any exception during the query is swallowed, so the caller receives the values read
            // so far, possibly none.
            return returnVal;
        }

        /// <summary>
        /// Reads up to dynamicFieldLimit values from the first column of the rule's filtered data
        /// reader. Simple rules use the overload taking only fieldData; other rules also receive
        /// numParametersUsed by reference, starting at 1.
        /// </summary>
        private List<string> ReadRuleValues(FormLogicRuleInfo rule, FieldValueCollection fieldData, int dynamicFieldLimit)
        {
            List<string> returnVal = new List<string>();
            int numParametersUsed = 1;

            try
            {
                // GetDataReader returns a null record if dependent field is not set, which will cause exception to be thrown when calling GetString
                using (LfDataReader reader = rule.IsSimple ? rule.GetDataReader(fieldData) : rule.GetDataReader(fieldData, ref numParametersUsed))
                {
                    // The limit is checked before Read, so once the limit is reached no further
                    // row is fetched.
                    for (long i = 0; i < dynamicFieldLimit && reader.Read(); i++)
                    {
                        returnVal.Add(reader.GetString(0));
                    }
                }
            }
            catch (Exception)
            {
                // When the dynamic field comes from another template 
                // and a ObnevioDatabaseException (You do not have sufficient access right for this exception)
                // or other exception occurred, we just need to ignore it and carry on with the next field
            }

            // On any exception the values read before it are returned, so a partial list is
            // possible.
            return returnVal;
        }

        #region GetAllTagNames

        /// <summary>
        /// Returns all tag names
        /// </summary>
        /// <returns>TagData with all tag names</returns>
        [WLWebMethod]
        public TagData GetAllTags(string repoName)
        {
            // Only tags authorized for the session are enumerated. Internal names and display
            // names are kept in two parallel arrays, with display names falling back to the raw
            // name.
            var TagData = new TagData();
            var conn = GetConnection(repoName);
            List<string> tagData = new List<string>();
            List<string> tagDisplayNames = new List<string>();

            try
            {
                using (TagInfoReader reader = Tag.EnumAuthorized(conn.Session))
                {
                    foreach (TagInfo tag in reader)
                    {
                        // Get tag display name
                        string tagDisplayName = tag.Name;
                        var displayName = FolderListingService.GetDisplayName(tag.Name, conn, conn.GetTagProperties(conn));
                        if (displayName != null)
                        {
                            tagDisplayName = displayName;
                        }
                        tagDisplayNames.Add(tagDisplayName);
                        tagData.Add(tag.Name);
                    }
                }
            }
            catch (ObnevioRepositoryException e)
            {
                // Repository exceptions are logged only when LFError.IsDisconnected says the
                // session was lost; other repository errors are dropped silently. Any other
                // exception is always logged. In every case the partial lists are returned.
                if (LFError.IsDisconnected(e))
                {
                    Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                }
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.ERROR);
            }

            TagData.tagData = tagData.ToArray();
            TagData.tagDisplayNames = tagDisplayNames.ToArray();
            return TagData;
        }
        #endregion

        #region GetAllEntryLinkTypes

        /// <summary>
        /// Returns all entry link types in relationship data
        /// </summary>
        /// <returns>RelationshipData with all entry link types.</returns>
        [WLWebMethod]
        public RelationshipData GetEntryLinks(string repoName)
        {
            var relationshipData = new RelationshipData();
            var conn = GetConnection(repoName);
            List<string> names = new List<string>();
            List<string> values = new List<string>();
            try
            {
                // Each link type contributes two entries: its source label with value
                // "RELATIONSRC=" plus the id, and its target label with "RELATIONDST=" plus the
                // id. Link type 7 with labels Parent and Child gives names [Parent, Child] and
                // values [RELATIONSRC=7, RELATIONDST=7].
                using (EntryLinkTypeInfoReader reader = EntryLinkType.EnumAll(conn.Session))
                {
                    foreach (EntryLinkTypeInfo linkRel in reader)
                    {
                        names.Add(linkRel.SourceLabel);
                        values.Add("RELATIONSRC=" + linkRel.Id.ToString());

                        names.Add(linkRel.TargetLabel);
                        values.Add("RELATIONDST=" + linkRel.Id.ToString());
                    }
                }
            }
            catch (ObnevioRepositoryException e)
            {
                if (LFError.IsDisconnected(e))
                {
                    Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                }
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.ERROR);
            }

            relationshipData.names = names.ToArray();
            relationshipData.values = values.ToArray();
            return relationshipData;
        }

        #endregion

        #region GetRecordsReviewCycles
        /// <summary>
        /// Gets the records review cycles.
        /// </summary>
        [WLWebMethod]
        public ReviewPeriodCycle GetReviewCycles(string repoName)
        {
            var reviewCycle = new ReviewPeriodCycle();
            var codeList = new List<string>();
            var descriptionList = new List<string>();
            var conn = GetConnection(repoName);
            try
            {
                // Codes and descriptions are kept as parallel arrays in enumeration order. Errors
                // follow the same logging rules as GetAllTags and return what was read.
                using (CalendarCycleInfoReader cycleReader = CalendarCycle.EnumAll(conn.Session))
                {
                    foreach (CalendarCycleInfo calCycle in cycleReader)
                    {
                        codeList.Add(calCycle.Code);
                        descriptionList.Add(calCycle.Description);
                    }
                }
            }
            catch (ObnevioRepositoryException lE)
            {
                if (LFError.IsDisconnected(lE))
                {
                    Logger.WriteLogEntry(lE, WLLogLevel.ERROR);
                }
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.ERROR);
            }

            reviewCycle.code = codeList.ToArray();
            reviewCycle.description = descriptionList.ToArray();
            return reviewCycle;
        }
        #endregion

        #region GetCurrentLocations

        /// <summary>
        /// Gets the current records locations.
        /// </summary>
        [WLWebMethod]
        public LocationData getCurrentLocations(string repoName)
        {
            var locationData = new LocationData();
            List<string> locationlist = new List<string>();
            var conn = GetConnection(repoName);
            try
            {
                // Only location names are returned, in enumeration order; errors return the names
                // read so far.
                using (LocationInfoReader locReader = Location.EnumAll(conn.Session))
                {
                    foreach (LocationInfo loc in locReader)
                    {
                        locationlist.Add(loc.Name);
                    }
                }
            }
            catch (ObnevioRepositoryException lE)
            {
                if (LFError.IsDisconnected(lE))
                {
                    Logger.WriteLogEntry(lE, WLLogLevel.ERROR);
                }
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.ERROR);
            }

            locationData.locationData = locationlist.ToArray();
            return locationData;
        }
        #endregion

        #endregion

        #region Search Results
        /// <summary>
        /// Retrieves a portion of the search listing given the starting row number and number of rows received
        /// </summary>
        [WLWebMethod]
        public SearchResults GetSearchListing(string repoName, string searchSyn, string searchUuid, string sortColumn, int startIdx, int endIdx, bool getNewListing, int sortOrder, bool displayInGridView)
        {
            bool allowstreaming = true;
            try
            {
                allowstreaming = GlobalUserSettings.GetAllowMediaStreaming(HttpContext.Current.Request);
            }
            catch (Exception)
            {

            }

            WLConnection conn = GetConnection(repoName);

            // This should never happen. Prior to issue in 6.4 where GetConnection ignored repoName, the below message
            // was suggestive that conn was in actuality null before GetSearchListingAux, which would not happen except
            // if the user profile somehow got detached from LFSession.
            SearchResults searchResults = new SearchResults();
            // A missing connection is reported through failed and errMsg "ConnectionError" rather
            // than as an exception, so the page can show a message.
            if (conn == null)
            {
                searchResults.errMsg = "ConnectionError";
                searchResults.failed = true;
                return searchResults;
            }

            // The arguments are reordered for GetSearchListingAux, where getNewListing and
            // searchUuid come last.
            return GetSearchListingAux(conn, searchSyn, sortColumn, startIdx, endIdx, sortOrder, displayInGridView, getNewListing, searchUuid);
        }

        /// <summary>
        /// Gets the min number of template fields
        /// </summary>
        [WLWebMethod]
        public int GetMinTemplateFields(string repoName)
        {
            WLVirtualDirectory customSettings;
            // The virtual directory settings are looked up for the repository's account;
            // customSettings is used directly afterwards with no null check.
            WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(repoName)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out customSettings);
            int numFields = customSettings.MinFieldsInTemplateSearch;

            return numFields;
        }

        /// <summary>
        /// Given a search syntax, return all entry ids from the returned list. Primarily used during grouped searching
        /// within the search filter
        /// </summary>
        /// <param name="repoName">the repo the search is ran against</param>
        /// <param name="searchSyn">the search syntax string</param>
        /// <param name="searchUuid">the search UUID, which was generated at the beginning of the search</param>
        /// <returns></returns>
        [WLWebMethod]
        public String[] GetSearchListingIds(string repoName, string searchSyn, string searchUuid)
        {
            // Returns the ids of every row in a search's listing, in the order given by the stored
            // listing parameters. The stored search is reused when its UUID matches; otherwise
            // searchSyn is run again.
            List<string> ids = new List<string>();
            bool runNewSearch = false;
            Search curSearch = null;
            WLConnection conn = GetConnection(repoName);
            // Null when either ActiveSearchListing or its CurrentListingObject is missing, which
            // forces a new search below.
            var activeSearchListingsObject = (conn.ActiveSearchListing != null && conn.ActiveSearchListing.CurrentListingObject != null) ? conn.ActiveSearchListing.CurrentListingObject : null;

            //if we have not yet ran a search, or if this listing was never saved, create a new search object
            if (activeSearchListingsObject == null ||
                activeSearchListingsObject.searchObject == null ||
                activeSearchListingsObject.searchObject.SearchUuid != searchUuid)
            {
                runNewSearch = true;
            }

            if (runNewSearch)
            {
                curSearch = RunSearch(searchSyn, conn);
            }
            else
            {
                curSearch = activeSearchListingsObject.searchObject;
            }

            // The listing is enumerated under ActiveSearchListingLock, so it does not interleave
            // with GetSearchListingAux replacing the stored listing. It uses the stored Params, so
            // the ids follow the same columns and sort as the last listing built on this
            // connection.
            using (new LockWrapper(conn.ActiveSearchListingLock))
            {
                using (SearchResultListing listing = curSearch.GetResultListing(conn.ActiveSearchListing.CurrentListingObject.Params))
                {
                    foreach (EntryListingRow item in listing)
                    {
                        ids.Add(item.GetDatumAsString(SystemColumn.Id));
                    }
                }
            }
            return ids.ToArray();
        }

        /// <summary>
        /// Retrieves a portion of the search listing given the starting row number and number of rows received
        /// </summary>
        public SearchResults GetSearchListingAux(WLConnection conn, string searchSyn, string sortColumn, int startIdx, int endIdx, int sortOrder, bool displayInGridView, bool getNewListing, string searchUUID)
        {
            // Builds one page of search results. It works out sort columns and display columns (or
            // reuses the stored ones), builds or reuses the SearchResultListing, and stores the
            // state on conn.ActiveSearchListing. It then turns rows startIdx up to endIdx into
            // ListingRow objects enriched with tags, context hits, metadata and icons.
            SearchResults results = null;
            results = new SearchResults();
            string repoName = "";
            if (conn != null)
            {
                repoName = conn.Name;
            }

            WLVirtualDirectory customSettings;
            // customSettings may stay null if the virtual directory lookup fails; the site sort
            // defaults below are applied only when it is set.
            WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(repoName)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out customSettings);

            // Controls whether edoc rows get a media handler URL; if reading the setting throws,
            // streaming stays allowed.
            bool streamable = true;
            try
            {
                streamable = GlobalUserSettings.GetAllowMediaStreaming(HttpContext.Current.Request);
            }
            catch (Exception)
            {

            }

            // Build column list
            List<SearchListingColumn> columns = new List<SearchListingColumn>();
            bool sortAscending = true;

            var sortColList = new List<SortColumn>();
            SortColumn[] sortCols; //maintain an array of all columns used to sort each row
            Obnevio.RepositoryAccess.SearchResultListing listing;
            int numColumns;
            bool hideRelevanceColumn = true;
            // RetrieveSearch returns the cached search for searchUUID when one is still available;
            // otherwise it runs searchSyn and caches the result.
            Search search = RetrieveSearch(conn, searchSyn, searchUUID);

            // Set the browse page properties (which modules to display, which fields are being displayed
            // in which view, which properties to display in each view, and thumbnail display options)
            // based on browse page properties config in wl_sysconfig (which may be stored in WebStorage).
            SearchResultProperties sProps = GetSearchResultsOptionsFromConfig(conn.Name);
            // This must run before the null fallback below. With null it writes the built-in
            // display defaults into results; if sProps were replaced first, results would instead
            // get the empty fallback object's zero-valued display types and a null order.
            SetSearchResultPropertiesFromConfig(sProps, ref results);
            if (sProps == null)
            {
                // In-code defaults used when the configuration file could not be read: at most 5
                // thumbnails and 5 context hits, entry property codes in the listed order, and
                // empty metadata fields shown.
                sProps = new SearchResultProperties();
                sProps.thumbnailMaxListSize = 5;
                sProps.contextHitMaxListSize = 5;
                sProps.entryProperties = new[] { "4", "2", "3", "0", "1" };
                sProps.showEmptyFields = true;
            }

            var listingObject = conn.ActiveSearchListing.CurrentListingObject;
            // Determine whether a new listing must be created, or we can reuse the existing listing...
            // Set the result's sort column, sort direction, result listing(SearchResultListing), and search object
            bool searchMatch = (listingObject.listing != null && listingObject.searchObject?.SearchUuid == search.SearchUuid);
            SortDirection sortDirection = SortDirection.Ascending;
            // The stored listing is reused only when the caller did not ask for a new one and the
            // stored listing belongs to the same search UUID. Column list, sort state, relevance
            // flag and column count are then copied under the lock, and paging simply reads
            // another slice of the same listing.
            if (!getNewListing && searchMatch)
            {
                using (new LockWrapper(conn.ActiveSearchListingLock))
                {
                    columns = listingObject.columns;
                    listing = listingObject.listing;
                    // Built sort column lists always contain at least one entry, because either
                    // the parsed sort column or the site default column is added; this indexing
                    // relies on that.
                    sortColumn = listingObject.sortColumns[0].name;
                    sortCols = listingObject.sortColumns;
                    sortDirection = (listingObject.sortAscending ? SortDirection.Ascending : SortDirection.Descending);
                    sortAscending = (listingObject.sortAscending ? true : false);
                    hideRelevanceColumn = listingObject.hideRelevanceColumn;
                    numColumns = conn.ActiveSearchListing.numColumns;
                }
            }
            else
            {
                bool reuseColumns = false;

                // If the column selection has not changed since the last listing, reuse the existing columns
                if (displayInGridView && searchMatch)
                {
                    // Columns are reused when the SearchColumnsModifiedTime cookie is absent or
                    // still equals the value stored at the last build, meaning the column choice
                    // has not changed since then.
                    var columnsModCookie = HttpContext.Current.Request.Cookies.Get("SearchColumnsModifiedTime");
                    if (columnsModCookie == null
                        || (columnsModCookie != null && listingObject.ColumnsCookieLastModified == columnsModCookie.Value))
                    {
                        reuseColumns = true;
                        columns = listingObject.columns;
                    }
                }

                using (new LockWrapper(conn.ActiveSearchListingLock))
                {
                    // The stored listing is cleared first, so a concurrent request cannot take the
                    // reuse branch with a listing that is about to be replaced.
                    conn.ActiveSearchListing.CurrentListingObject.listing = null;
                }

                // Columns are obtained from the ColumnSelect cookie
                var columnDisplaySortOrder = ColumnDisplaySortOrderEnum.Unspecified;
                // Reads the user's column selection named "SearchColumns", along with the sort
                // column type and direction stored with it.
                System.Collections.ArrayList selectedColumns = ColumnSelect8.GetSelectedColumns(conn, "SearchColumns", null, out var columnSortType, out columnDisplaySortOrder);

                // Can't get sort order/column form the grid view, reading from ColumnSelect cookie
                if (string.IsNullOrEmpty(sortColumn) && columnSortType != null)
                {
                    // A string sort type is an advanced field and gets the "f_" prefix; any other
                    // type is a system column and its enum name is used. For example, a field
                    // "Invoice" becomes "f_Invoice", and the prefix is stripped again before
                    // SetSortColumn. Direction A, or the zero value, maps to sortOrder 0; anything
                    // else maps to 1.
                    sortColumn = columnSortType is string ?
                        "f_" + columnSortType?.ToString()
                        : columnSortType.ToString();
                    sortOrder = (columnDisplaySortOrder == ColumnDisplaySortOrderEnum.A || (int)columnDisplaySortOrder == 0) ? 0 : 1;
                }

                // Get site specific column and direction
                SystemColumn siteColumn = SystemColumn.RelevanceRanking;
                var defaultSortSearchColumn = new SortColumn();
                var siteColumnName = "";

                if (customSettings != null)
                {
                    string colTemp = customSettings.SearchResultsSortColumn;
                    SystemColumn parsedColumnName;

                    if (Enum.TryParse(colTemp, out parsedColumnName))
                    {
                        // siteColumnName holds the localized name, and IsColumnType later compares
                        // it with localized names; it stays empty when the configured text does
                        // not parse.
                        siteColumnName = EntrySorter.GetColumnNameWithSessionLang(parsedColumnName, strings);
                    }

                    if (!string.IsNullOrEmpty(siteColumnName))
                    {
                        defaultSortSearchColumn.localizedName = siteColumnName;
                        defaultSortSearchColumn.name = colTemp;
                    }

                    // Assigned even when TryParse failed, in which case parsedColumnName holds the
                    // enum's default value.
                    siteColumn = parsedColumnName;

                    //If we do not have a sort order from the query string, then use the default sort direction
                    if (sortOrder == 2 && string.Equals(customSettings.SearchResultsSortDirection, "D"))
                    {
                        // sortOrder 2 comes in when no direction was requested. With a site
                        // direction of "D" it becomes 1, so the checks below keep it Descending.
                        sortDirection = SortDirection.Descending;
                        sortOrder = 1;
                    }
                }

                string prevSortColumn = "";
                SortColumn prevSearchColumn = null;
                // sortOrder 0 forces ascending and 1 forces descending; any other value keeps the
                // direction already chosen (ascending, unless the site default changed it).
                if (sortOrder == 0)
                {
                    sortDirection = SortDirection.Ascending;
                }

                if (sortOrder == 1)
                {
                    sortDirection = SortDirection.Descending;
                }

                sortAscending = (sortDirection == SortDirection.Ascending);
                var listingSettings2 = new SearchListingSettings();
                sortColList = new List<SortColumn>();

                // Three cases: a system column name, an advanced field name possibly carrying
                // "f_", or no sort column, which uses the site column. Only this one column is
                // passed to listingSettings2.SetSortColumn; the other entries in sortColList are
                // only reported back through sortCols.
                if (!string.IsNullOrEmpty(sortColumn))
                {
                    SystemColumn sortCol;

                    // For a system column, its localized name is kept in prevSortColumn, so the
                    // tie-breakers below can skip the column that is already primary.
                    if (Enum.TryParse(sortColumn, out sortCol))
                    {
                        var sortCol2 = new SortColumn();
                        sortCol2.localizedName = EntrySorter.GetColumnNameWithSessionLang(sortCol, strings);
                        prevSortColumn = sortCol2.localizedName;
                        sortCol2.name = sortCol.ToString();

                        sortColList.Add(sortCol2);
                        prevSearchColumn = sortCol2;

                        // Tell the listing the sort type and order, add the sorted column to the columns list if it is not already there
                        listingSettings2.SetSortColumn(sortCol, sortDirection);
                    }
                    else
                    {
                        //if not a predefined type, then we advanced columns from the ColumnSelect cookie

                        if (sortColumn.Length > 2 && sortColumn.Substring(0, 2) == "f_")
                        {
                            // Strips the "f_" prefix added for advanced fields, turning
                            // "f_Invoice" back into "Invoice".
                            sortColumn = sortColumn.Substring(2);
                        }
                        listingSettings2.SetSortColumn(sortColumn, sortDirection); //ColumnSelect will decide the 'f{0}' form
                    }
                }
                else
                {
                    listingSettings2.SetSortColumn(siteColumn, sortDirection);
                }

                // The site default becomes the second sort column unless it equals the primary.
                // For example, with site default RelevanceRanking and sortColumn "Name", the final
                // list is Name, RelevanceRanking, CreationDate, LastModified, because Relevance
                // and Name are skipped below as already present. With an advanced or missing sort
                // column, the default is added first.
                if (prevSearchColumn != null)
                {
                    if (prevSearchColumn.name != defaultSortSearchColumn.name && defaultSortSearchColumn.name != sortColumn)
                    {
                        sortColList.Add(defaultSortSearchColumn);
                    }
                }
                else
                {
                    sortColList.Add(defaultSortSearchColumn);
                }

                var relevanceRankingString = EntrySorter.GetColumnNameWithSessionLang(SystemColumn.RelevanceRanking, strings);

                // Always attempt to add Relevance Ranking to sort columns list (will have the lowest priority)
                if (!IsColumnType(prevSortColumn, SystemColumn.RelevanceRanking) && !IsColumnType(siteColumnName, SystemColumn.RelevanceRanking))
                {
                    // Relevance, Name, CreationDate and LastModified are appended in that order as
                    // tie-breakers. Each is skipped when it already matches the primary column or
                    // the site default, by localized name or by the "C:" form checked in
                    // IsColumnType.
                    SortColumn sortCol2 = new SortColumn();
                    sortCol2.localizedName = EntrySorter.GetColumnNameWithSessionLang(SystemColumn.RelevanceRanking, strings);
                    sortCol2.name = "RelevanceRanking";
                    sortColList.Add(sortCol2);
                }

				// Always attempt to add Name to sort columns list (will have a low priority)
				SortColumn nameSortColumn = null;
                var nameColumnString = EntrySorter.GetColumnNameWithSessionLang(SystemColumn.Name, strings);
                if (!IsColumnType(prevSortColumn, SystemColumn.Name) && !IsColumnType(siteColumnName, SystemColumn.Name))
                {
                    SortColumn sortCol2 = new SortColumn();
                    sortCol2.localizedName = EntrySorter.GetColumnNameWithSessionLang(SystemColumn.Name, strings);
                    sortCol2.name = SystemColumn.Name.ToString();
                    sortColList.Add(sortCol2);
                    nameSortColumn = sortCol2;
                }

				// Always attempt to add Creation Date to sort columns list (will have a low priority)
				var creationDateColumnString = EntrySorter.GetColumnNameWithSessionLang(SystemColumn.CreationDate, strings);
                if (!IsColumnType(prevSortColumn, SystemColumn.CreationDate) && !IsColumnType(siteColumnName, SystemColumn.CreationDate))
                {
                    SortColumn sortCol2 = new SortColumn();
                    sortCol2.localizedName = EntrySorter.GetColumnNameWithSessionLang(SystemColumn.CreationDate, strings);
                    sortCol2.name = SystemColumn.CreationDate.ToString();
                    sortColList.Add(sortCol2);
                }

				// Always attempt to add Last Modified to sort columns list (will have the lowest priority)
				var lastModifiedColumnString = EntrySorter.GetColumnNameWithSessionLang(SystemColumn.LastModified, strings);
                if (!IsColumnType(prevSortColumn, SystemColumn.LastModified) && !IsColumnType(siteColumnName, SystemColumn.LastModified))
                {
                    SortColumn sortCol2 = new SortColumn();
                    sortCol2.localizedName = EntrySorter.GetColumnNameWithSessionLang(SystemColumn.LastModified, strings);
                    sortCol2.name = SystemColumn.LastModified.ToString();
                    sortColList.Add(sortCol2);
                }

                // Set the sort columns array to the list of sort columns. The first sort column will take priority in
                // sorting the entries rows are sorting by the first column, then will consider the second, etc. When all sort
                // columns are equal, rows will be sorted by relevance rank
                sortCols = sortColList.ToArray();

                // List of all possible columns to display in the browse listing. If not currently in column list, will be added in functions below
                var allDisplayableColumns = new ArrayList() { SystemColumn.Name, SystemColumn.RelevanceRanking, SystemColumn.Flags, SystemColumn.CreationDate, SystemColumn.EntryType, SystemColumn.Id, SystemColumn.LinkTo, SystemColumn.LinkType, SystemColumn.TemplateName, SystemColumn.LastModified, SystemColumn.Extension };

                // Rebuilds the display columns from the column selection. Name always comes first,
                // and in grid view the sort column comes second, carrying over its selected width
                // when it was selected.
                if (!reuseColumns) // Populate from column selection cookie
                {
                    // Create the Name column first
                    var idColumnList = new ArrayList() { new ColumnSelect8.SelectedColumn() { type = SystemColumn.Name } };
                    // System columns listed here are still added to the listing but marked hidden
                    // unless the user selected them. They are added because the row loop reads
                    // EntryType, LinkTo, LinkType, Id, Flags and the dates by column.
                    var hiddenColList = new List<string> { "EntryType", "LinkTo", "LinkType", "TemplateName", "Id", "Flags", "CreationDate", "LastModified", "Extension", "RelevanceRanking" };

                    if (!string.IsNullOrEmpty(sortColumn) && displayInGridView)
                    {
                        if (Enum.TryParse(sortColumn, out SystemColumn sortCol2))
                        {
                            // Name is already the first entry, so a sort on Name or DisplayName
                            // adds nothing here.
                            if (sortCol2.ToString() != "DisplayName" && sortCol2.ToString() != "Name")
                            {
                                var aNameTemp = (from x in selectedColumns.ToArray().Where(x => ((ColumnSelect8.SelectedColumn)x).type.ToString() == sortCol2.ToString()) select x).FirstOrDefault();
                                if (aNameTemp != null)
                                {
                                    idColumnList.Add(new ColumnSelect8.SelectedColumn() { type = sortCol2, width = ((ColumnSelect8.SelectedColumn)aNameTemp).width });
                                }
                                else
                                {
                                    idColumnList.Add(new ColumnSelect8.SelectedColumn() { type = sortCol2 });
                                }
                                if (hiddenColList.Contains(sortCol2.ToString()))
                                {
                                    hiddenColList.Remove(sortCol2.ToString());
                                }
                            }
                        }
                        else
                        {
                            // An advanced field sort column is matched against the selection by
                            // its string form to reuse the selected width.
                            var aNameTemp = (from x in selectedColumns.ToArray().Where(x => ((ColumnSelect8.SelectedColumn)x).type.ToString() == sortColumn.ToString()) select x).FirstOrDefault();
                            if (aNameTemp != null)
                            {
                                idColumnList.Add(new ColumnSelect8.SelectedColumn() { type = sortColumn, width = ((ColumnSelect8.SelectedColumn)aNameTemp).width });
                            }
                            else
                            {
                                idColumnList.Add(new ColumnSelect8.SelectedColumn() { type = sortColumn });
                            }
                        }
                    }
                    foreach (ColumnSelect8.SelectedColumn column in selectedColumns)
                    {
                        // A selected Name column only contributes its width to the Name entry
                        // created first, so Name never appears twice.
                        if (column.type.GetType() == typeof(SystemColumn)
                            && (SystemColumn)column.type == SystemColumn.Name)
                        {
                            ((ColumnSelect8.SelectedColumn)idColumnList[0]).width = column.width;
                        }
                        else
                        {
                            // Do not add sort column again if using grid view
                            if (!string.IsNullOrEmpty(sortColumn) && displayInGridView)
                            {
                                // In grid view the sort column was already inserted second, so its
                                // entry from the selection is skipped, whether it matches as a
                                // system column or as a string.
                                if (Enum.TryParse(sortColumn, out SystemColumn sortCol2)
                                    && column.type.GetType() == typeof(SystemColumn)
                                )
                                {
                                    if (((SystemColumn)column.type).ToString() == sortCol2.ToString())
                                    {
                                        continue;
                                    }
                                }
                                if (column.type.ToString() == sortColumn)
                                {
                                    continue;
                                }
                            }

                            idColumnList.Add(column);
                            if (hiddenColList.Contains(column.type.ToString()))
                            {
                                // A selected RelevanceRanking stays hidden in grid view; the row
                                // loop unhides it later when hideRelevanceColumn is false.
                                if (column.type.ToString() == "RelevanceRanking")
                                {
                                    if (!displayInGridView)
                                    {
                                        hiddenColList.Remove(column.type.ToString());
                                    }
                                }
                                else
                                {
                                    hiddenColList.Remove(column.type.ToString());
                                }
                            }
                        }
                    }
                    // Except compares the boxed column types by value, so any displayable system
                    // column still missing is appended at the end. Unless it was selected or is
                    // the sort column, it keeps its hidden mark from hiddenColList.
                    var differenceQuery = allDisplayableColumns.ToArray().Except(idColumnList.ToArray().Select((x) => ((ColumnSelect8.SelectedColumn)x).type));
                    foreach (object columnType in differenceQuery)
                    {
                        idColumnList.Add(new ColumnSelect8.SelectedColumn() { type = columnType });
                    }

                    numColumns = idColumnList.Count;
                    columns = new List<SearchListingColumn>();

                    foreach (ColumnSelect8.SelectedColumn column in idColumnList)
                    {
                        bool multiValue = false;
                        string displayName = "";
                        Type columnType = column.type.GetType();
                        string columnName = column.type.ToString();
                        string propertyName = "";
                        bool hidden = false;

                        // System columns use their localized names and keep their enum name as
                        // column name. Advanced fields use their field display name, and their
                        // column name gets the "f_" prefix that the sort column logic above strips
                        // again.
                        if (columnType.Equals(typeof(SystemColumn)))
                        {
                            listingSettings2.AddColumn((SystemColumn)column.type); // Add each column plus sort column to the listing
                                                                                   // Get the column display name, and check if its part of columns to remain hidden
                            Internationalizer newStrings = new Internationalizer();
                            // A fresh string table is loaded for each system column, and
                            // GetColumnName is used rather than the session-language variant.
                            newStrings.LoadStrings();
                            displayName = EntrySorter.GetColumnName((SystemColumn)column.type, newStrings);
                            propertyName = string.Format("{0}", (int)column.type);
                            if (hiddenColList.Contains(columnName))
                            {
                                hidden = true;
                            }
                        }
                        else
                        {
                            listingSettings2.AddColumn((string)column.type);
                            displayName = (string)column.type; //Advanced field column

                            // Get advanced column display name
                            var advDisplayName = FolderListingService.GetDisplayName(displayName, conn, conn.GetFieldProperties(conn));
                            if (advDisplayName != null)
                            {
                                displayName = advDisplayName;
                            }

                            propertyName = "f" + Uri.EscapeDataString(columnName);
                            columnName = "f_" + columnName;
                        }
                        // Every column is reported as non-numeric and single-valued; only hidden
                        // and width vary.
                        var col = new SearchListingColumn()
                        {
                            name = columnName,
                            displayName = displayName,
                            type = column.type,
                            isNumeric = false,
                            hidden = hidden,
                            multiValue = multiValue,
                            width = column.width
                        };
                        columns.Add(col);
                    }
                }

                else // Reusing the existing columns
                {
                    // The same columns are added again in the same order. This matters because row
                    // data below is read by position col + 1, so listing column positions must
                    // line up with the columns list.
                    foreach (SearchListingColumn column in columns)
                    {
                        if (column.type.GetType().Equals(typeof(SystemColumn)))
                        {
                            listingSettings2.AddColumn((SystemColumn)column.type); // Add each column plus sort column to the listing
                        }
                        else
                        {
                            listingSettings2.AddColumn((string)column.type); // Add each column plus sort column to the listing
                        }
                    }
                }

                // The listing is built from the accumulated column and sort settings, with 100 as
                // the second argument.
                listing = search.GetResultListing(listingSettings2, 100);

				//if relevance ranking is the sort order for no search parameters, then replace it with whatever the site specific sort parameters are
				if (search.GetHitCount() == 0 && listing.RowCount > 0 && (sortCols.Length != 0) && (sortCols[0]).name == "RelevanceRanking")
                {
                    // When there are no hits but the listing has rows and relevance is the primary
                    // sort, relevance is removed. If the site default is also relevance, Name is
                    // moved to the front.
                    sortColList = ReplaceRelevanceSortColumn(siteColumnName, sortColList);
                    sortCols = sortColList.ToArray();
                    hideRelevanceColumn = false;

                }
                else
                {
                    // Both branches clear hideRelevanceColumn, so a freshly built listing always
                    // reports it as false.
                    hideRelevanceColumn = false;
                }

                // Set active search object, updating its fields from the most recent search result
                var columnsModCookie2 = HttpContext.Current.Request.Cookies.Get("SearchColumnsModifiedTime");
                // Stored so the next request can compare the cookie at the column reuse check
                // above.
                var columnsModCookieVal = columnsModCookie2?.Value;

                using (new LockWrapper(conn.ActiveSearchListingLock))
                {
                    // The new listing, search, module sizes, sort state, columns and cookie value
                    // are all written together under the lock, for later requests on this
                    // connection to reuse.
                    conn.ActiveSearchListing.Listing = listing;
                    conn.ActiveSearchListing.Search = search;
                    conn.ActiveSearchListing.thumbnailMaxSize = sProps.thumbnailMaxListSize;
                    conn.ActiveSearchListing.entryProperties = sProps.entryProperties;
                    conn.ActiveSearchListing.contextHitMaxListSize = sProps.contextHitMaxListSize;
                    conn.ActiveSearchListing.numColumns = columns.Count;
                    conn.ActiveSearchListing.showEmptyFields = sProps.showEmptyFields;
                    conn.ActiveSearchListing.Params = listingSettings2;
                    conn.ActiveSearchListing.SortColumns = sortCols;
                    conn.ActiveSearchListing.SortAscending = (sortDirection == SortDirection.Ascending);
                    conn.ActiveSearchListing.HideRelevanceColumn = hideRelevanceColumn;
                    conn.ActiveSearchListing.Columns = columns;
                    conn.ActiveSearchListing.ColumnsCookieLastModified = columnsModCookieVal;
                }
            }

            UserSettings userSettings = conn.SettingsCache.GetUserSettings(conn);
            results.openIfOneResult = UserSettings.GetBooleanValue(userSettings["[Search]OpenIfOneResult"], true);
            results.showColumnPicker = FolderListingService.getVdirSettings(repoName);
            results.searchUUID = search.SearchUuid;
            results.sortColumns = sortCols;
            results.command = searchSyn;
            results.columns = columns;
            results.sortAscending = sortAscending;
            results.displayRelevanceColumn = hideRelevanceColumn;
            results.results = new System.Collections.Generic.List<ListingRow>();
            results.hitCount = listing.RowCount;

            // startIdx is zero-based and inclusive, endIdx exclusive, and endIdx is clamped to the
            // hit count. For example, with 42 hits, 40 to 60 becomes 40 to 42 and yields 2 rows,
            // while a start of 50 yields 0 rows. GetRowsData takes a one-based first row, hence
            // startIdx + 1.
            var numRows = endIdx - startIdx;
            if (endIdx > results.hitCount)
            {
                endIdx = results.hitCount;
                numRows = Math.Max(endIdx - startIdx, 0);
            }

            if (results.hitCount > 0)
            {
                var rowsData = listing.GetRowsData(startIdx + 1, numRows);
                // Tracks the zero-based position of the current row; listing.GetDatum is
                // one-based, so every call adds 1.
                var absRowNumber = startIdx;

                foreach (var rowData in rowsData)
                {
                    var curRow = new ListingRow();

                    // Name
                    curRow.name = rowData.GetDatumAsString(SystemColumn.Name);

                    // Type
                    curRow.type = (int)listing.GetDatum(absRowNumber + 1, SystemColumn.EntryType);

                    // get shortcutTargetId
                    object shortutTargetIdObject = listing.GetDatum(absRowNumber + 1, SystemColumn.LinkTo); // it is LF.LINKTO in OpenAPI. Previous API was ws_shortcuttargetid.
                    // LinkTo is null for entries that are not shortcuts, so shortcutTargetId is
                    // set only when a target exists.
                    if (shortutTargetIdObject != null)
                    {
                        curRow.shortcutTargetId = (int)shortutTargetIdObject;
                    }
                    curRow.targetType = (int)listing.GetDatum(absRowNumber + 1, SystemColumn.LinkType);
                    curRow.entryId = (int)listing.GetDatum(absRowNumber + 1, SystemColumn.Id);
                    // ws_modifydate and ws_createdate were converted from string values of column08 and column09, respectively, to Datetime values converted to UTC
                    string templateName = rowData.GetDatumAsString(SystemColumn.TemplateName);
                    string pageCount = "";
                    // Dates are converted to the user's time zone for the properties summary; the
                    // raw string is passed along with the datum.
                    string createDate = FolderListingService.TryConvertDateTimeColumnToUserTimeZone(conn, listing.GetDatum(absRowNumber + 1, SystemColumn.CreationDate), rowData.GetDatumAsString(SystemColumn.CreationDate));
                    string modifyDate = FolderListingService.TryConvertDateTimeColumnToUserTimeZone(conn, listing.GetDatum(absRowNumber + 1, SystemColumn.LastModified), rowData.GetDatumAsString(SystemColumn.LastModified));

                    // Shortcuts are followed and cached data discarded, so a shortcut to a
                    // document yields the target's DocumentInfo for the page count.
                    EntryInfo entryInfo = conn.OpenEntries.GetEntry(curRow.entryId, OpenOption.DiscardCached, ShortcutOption.FollowShortcut);
                    if (curRow.type == -2 || curRow.targetType == -2) //if document
                    {
                        var pageTotal = ((DocumentInfo)entryInfo).PageCount;

                        // The thumbnail count is capped at thumbnailMaxListSize: a 12-page
                        // document with a limit of 5 shows 5 thumbnails, a 3-page one shows 3.
                        if (pageTotal < sProps.thumbnailMaxListSize)
                            curRow.thumbnailPageCount = pageTotal;
                        else
                            curRow.thumbnailPageCount = sProps.thumbnailMaxListSize;

                        pageCount = pageTotal.ToString();
                    }

                    // tags
                    List<EntryTagInfo> tagList = new List<EntryTagInfo>();
                    // A failure while reading tags is logged at DEBUG, and tags then stays unset
                    // for this row.
                    try
                    {
                        EntryTagCollection collection = entryInfo.GetAssignedTags();
                        foreach (EntryTag et in collection)
                        {
                            TagInfo tg = Tag.GetInfo(et.TagId, conn.Session);
                            EntryTagInfo entryTagInfo = new EntryTagInfo();
                            entryTagInfo.name = tg.Name;
                            entryTagInfo.isSecure = tg.IsSecure;
                            entryTagInfo.id = tg.Id;
                            tagList.Add(entryTagInfo);
                        }
                        curRow.tags = tagList.ToArray();
                    }
                    catch (Exception e)
                    {
                        Logger.WriteLogEntry(e, WLLogLevel.DEBUG);
                    }

                    // Document Size
                    string docSize = rowData.GetDatumAsString(SystemColumn.DocumentSize);
                    curRow.entryProperties = getEntryProperties(sProps.entryProperties, templateName, createDate, modifyDate, pageCount, docSize, conn);

                    // If item is a document, check for context hits
                    if (curRow.type == -2)
                    {
                        // Context hits are read only when the row itself is a document, not
                        // through a shortcut. They are numbered from 1, and at most
                        // contextHitMaxListSize are returned.
                        try
                        {
                            ContextHitListing hitsLisitng = search.GetContextHitListing(curRow.entryId);
                            List<ContextHit> hitList = new List<ContextHit>();
                            for (int i = 1; i <= hitsLisitng.ContextHitCount && i <= sProps.contextHitMaxListSize; i++)
                            {
                                ContextHit contextHit = hitsLisitng.GetContextHit(i);
                                hitList.Add(contextHit);
                            }
                            curRow.contexthits = hitList.ToArray();
                        }
                        catch (Exception e)
                        {
                            Logger.WriteLogEntry(e, WLLogLevel.DEBUG);
                        }
                    }

                    // Set each row data item accordingly
                    curRow.data = new object[columns.Count];
                    // Each column's value is read by position col + 1, matching the order the
                    // columns were added to the listing settings. In grid view, RelevanceRanking
                    // is unhidden when the relevance flag is false.
                    for (var col = 0; col < results.columns.Count; col++)
                    {
                        if (results.columns[col].name == "RelevanceRanking" && hideRelevanceColumn == false && displayInGridView)
                        {
                            results.columns[col].hidden = false;
                        }
                        curRow.data[col] = listing.GetDatumAsString(absRowNumber + 1, col + 1);
                        object datumAsObject = listing.GetDatum(absRowNumber + 1, col + 1);
                        if (datumAsObject != null)
                        {
                            // Convert system times to the local time if collumn is a date time
                            if (datumAsObject is DateTime dateTimeValue)
                            {
                                // Only CreationDate and LastModified are moved to the user's time
                                // zone. Every DateTime column is then formatted with the DateTime
                                // field format in the current culture.
                                if (results.columns[col].name == string.Format("{0}", SystemColumn.CreationDate)
                                    || results.columns[col].name == string.Format("{0}", SystemColumn.LastModified))
                                {
                                    // updated to use DateTime instead of strings
                                    dateTimeValue = FolderListingService.ConvertDateTimeToUserTimeZone(conn, dateTimeValue);
                                }
                                curRow.data[col] = string.Format(CultureInfo.CurrentCulture, Util.FieldValueHelper.GetDateTimeFormatString(FieldType.DateTime), dateTimeValue);
                            }
                            else if (results.columns[col].name == string.Format("{0}", SystemColumn.ElectronicDocumentSize) || results.columns[col].name == string.Format("{0}", SystemColumn.DocumentSize))
                            {
                                // Size columns arrive as byte counts in string form and are
                                // converted back to a number for FolderListingService's size
                                // formatting.
                                Int64 numDocBytes = Convert.ToInt64(curRow.data[col]);
                                curRow.data[col] = FolderListingService.CalculateDocSizeDisplay(numDocBytes);
                            }
                        }
                    }

                    // Get entry metadata
                    curRow.metadata = GetMetadata(conn, curRow.entryId, sProps.showEmptyFields);

                    // Set row icon and image
                    object flags = listing.GetDatum(absRowNumber + 1, SystemColumn.Flags);
                    // The template id datum is used only to look up a template color;
                    // templateColor stays -1 when the row has no template.
                    object ci = listing.GetDatum(absRowNumber + 1, SystemColumn.TemplateId);

                    curRow.extension = rowData.GetDatumAsString(SystemColumn.Extension);

                    int templateColor = -1;

                    if (ci != null)
                    {
                        //Get template color from template id.
                        var id = Convert.ToInt32(ci);
                        templateColor = FolderListingService.getTemplateColor(conn, id);
                    }

                    FolderListingService.setIcon(flags, shortutTargetIdObject, curRow.entryId, ref curRow, templateColor, ci);
                    // The Edoc flag marks an electronic document. A media handler URL is added
                    // only when streaming is allowed and the extension maps to a media MIME type,
                    // and the tick count makes the URL differ on each request.
                    if (((int)flags & (int)Obnevio.RepositoryAccess.EntryFlags.Edoc) != 0)
                    {
                        curRow.isEdoc = true;
                        if (streamable)
                        {
                            curRow.mediaMimeType = MediaHelper.GetMediaMimeType(curRow.extension);
                            if (!string.IsNullOrEmpty(curRow.mediaMimeType))
                            {
                                curRow.mediaHandlerUrl = string.Format("mediahandler.ashx?id={0}&t={1}&{2}", curRow.entryId, DateTime.Now.Ticks, conn.DbOrRepoParam);
                            }
                        }
                    }
                    results.results.Add(curRow);
                    absRowNumber += 1;
                }
            }
            return results;
        }

        /// <summary>
        /// Copies module display settings from the configuration into the results. With no
        /// configuration every module is shown except thumbnails, which start minimized. The order
        /// letters are the same ones ReadEntriesFromFile records per module.
        /// </summary>
        private void SetSearchResultPropertiesFromConfig(SearchResultProperties sProps, ref SearchResults ret)
        {
            if (sProps == null)
            {
                ret.entryPropsDisplay = DisplayType.SHOW_ALWAYS;
                ret.contextHitDisplay = DisplayType.SHOW_ALWAYS;
                ret.userSelectedFieldsDisplay = DisplayType.SHOW_ALWAYS;
                ret.showUserPropertiesAsList = true;
                ret.thumbnailsDisplay = DisplayType.SHOW_MINIMIZED;
                ret.metadataDisplay = DisplayType.SHOW_ALWAYS;
                ret.showEmptyUserProperties = true;
                ret.showMetadataAsList = true;
                ret.propertiesOrder = new[] { "E", "U", "C", "M", "T" };
            }
            else
            {
                ret.entryPropsDisplay = sProps.entryDisplayType;
                ret.contextHitDisplay = sProps.contextHitDisplayType;
                ret.userSelectedFieldsDisplay = sProps.userDefinedDisplay;
                ret.showUserPropertiesAsList = sProps.displayUserPropsAsList;
                ret.thumbnailsDisplay = sProps.thumbnailDisplayType;
                ret.metadataDisplay = sProps.metadataDisplayType;
                ret.showEmptyUserProperties = sProps.showEmptyUserProperties;
                ret.showMetadataAsList = sProps.displayMetadataAsList;
                ret.propertiesOrder = sProps.order;
            }
        }

        /// <summary>
        /// Reuses a cached search only when the UUID is non-empty and present in the cache, and
        /// RetrieveCachedSearch still returns it; otherwise searchSyn is run and added to the cache
        /// under the same expiration.
        /// </summary>
        private Search RetrieveSearch(WLConnection conn, String searchSyn, String searchUUID)
        {
            Search searchObject;
            var searches = conn.OpenSearchCache;

            // If we have the info of the search object in an outer search object, reload that search
            if (!string.IsNullOrEmpty(searchUUID) && searches.GetAsReadOnlyList().Where(cachedSearch => cachedSearch.SearchUuid == searchUUID).Count() > 0)
            {
                searchObject = searches.RetrieveCachedSearch(searchUUID, searchExpiration);
                if (searchObject != null)
                {
                    return searchObject;
                }
            }

            searchObject = RunSearch(searchSyn, conn);
            searches.AddSearch(searchObject, searchExpiration);

            return searchObject;
        }

        /// <summary>
        /// Enum.Parse in ReadEntriesFromFile matches ModuleType attribute text against these names
        /// case-sensitively, so the configuration must use them exactly.
        /// </summary>
        enum ModuleTypeEnum { CONTEXT_HITS, THUMBNAILS, METADATA, ENTRY_PROPERTIES, USER_DEFINED }


        /// <summary>
        /// Returns the entry's field values as name and value pairs, with URLs in values marked up.
        /// It returns null when the entry no longer exists, and skips empty values unless
        /// showEmptyFields is set.
        /// </summary>
        private EntryFieldInfo[] GetMetadata(WLConnection conn, int entryId, bool showEmptyFields)
        {
            var metadata = new List<EntryFieldInfo>();
            // UseCached is chosen here, while the row loop fetched the same entry with
            // DiscardCached just before.
            var entry = conn.OpenEntries.GetEntry(entryId, OpenOption.UseCached, ShortcutOption.FollowShortcut);
            if (entry == null)
            {
                // Entry has been removed.
                return null;
            }

            FieldValueCollection fieldValues = entry.GetFieldValues();
            if (fieldValues != null)
            {
                foreach (var field in fieldValues)
                {
                    EntryFieldInfo fieldInfo = new EntryFieldInfo();

                    string fieldName = field.Key;
                    // Each value is formatted using its field definition from the connection's
                    // field cache, looked up by field name.
                    var fieldDefinition = conn.FieldCache.RetrieveTemplateField(conn.Session, fieldName);
                    string fieldValue = Util.FieldValueHelper.GetFieldAsString(fieldDefinition, field.Value, false);

                    fieldInfo.name = fieldName;
                    fieldInfo.values = new string[] { FolderListingService.MarkupURL(fieldValue) };
                    if (!string.IsNullOrEmpty(fieldValue) || showEmptyFields)
                    {
                        metadata.Add(fieldInfo);
                    }
                }
            }

            return metadata.ToArray();
        }

        /// <summary>
        /// Locates the search results configuration for the repository's account and parses it. Any
        /// failure returns null, which makes the callers fall back to built-in defaults; a missing
        /// file is logged only once.
        /// </summary>
        private SearchResultProperties GetSearchResultsOptionsFromConfig(string repoName)
        {
            try
            {
                CustomizationHelper helper = new CustomizationHelper(WLConnectionManager.GetAccountId(repoName), WLConfigHelper.UseWebStorage, "");
                string searchResultsWLConfigPath = helper.GetSearchResultsConfigFileLocalPath();
                return ReadEntriesFromFile(searchResultsWLConfigPath);
            }
            catch (FileNotFoundException e)
            {
                if (hasLoggedFileNotFoundException == false)
                {
                    Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                    hasLoggedFileNotFoundException = true;
                }
                return null;
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                return null;
            }
        }
        /// <summary>
        /// Holds the parsed configuration; module settings whose element is missing keep the type
        /// defaults of zero, false or null.
        /// </summary>
        class SearchResultProperties
        {
            internal string[] entryProperties;
            internal DisplayType entryDisplayType;
            internal int contextHitMaxListSize;
            internal DisplayType contextHitDisplayType;
            internal DisplayType metadataDisplayType;
            internal bool showEmptyFields;
            internal bool displayMetadataAsList;
            internal int thumbnailMaxListSize;
            internal DisplayType thumbnailDisplayType;
            internal DisplayType userDefinedDisplay;
            internal bool showEmptyUserProperties;
            internal bool displayUserPropsAsList;
            internal string[] order;
        }

        /// <summary>
        /// Builds the one-line properties summary. Each configured code in turn adds template name,
        /// creation date, last modified, page count or document size, joined with " - " and using
        /// labels in the session language when one is set. Dates and size are shown only with the
        /// PermitView_Dates right.
        /// </summary>
        private string getEntryProperties(string[] list, string templateName, string creationDate, string modifyDate, string pageCount, string docSize, WLConnection conn)
        {
            bool sessionLanguageVar = HttpContext.Current.Session["SessionLanguage"] != null;
            EntryPropertiesEnum[] propertyList = new EntryPropertiesEnum[list.Length];
            string ret = "";

            // Convert string list to int list
            int counter = 0;
            foreach (string curEntryPropInt in list)
            {
                // A code that does not parse leaves its slot at the enum's zero value, and that
                // slot is still processed in the loop below.
                if (int.TryParse(curEntryPropInt, out int result))
                {
                    propertyList[counter] = (EntryPropertiesEnum)result;
                }
                counter++;
            }

            bool hasViewDatesRights = conn.Session.HasAllFeatureRights(FeatureRights.PermitView_Dates);
            string seperator = " - ";
            foreach (EntryPropertiesEnum entryProp in propertyList)
            {
                if (entryProp == EntryPropertiesEnum.SHOW_TEMPLATE) // Show Template
                {
                    if (!string.IsNullOrEmpty(templateName))
                    {
                        ret = ret + templateName + " - ";
                    }
                    else
                    {
                        // With no template, the localized no-template text is shown in its place.
                        var noTemplate = strings.GetString("STR_NO_TEMPLATE_ASSIGNED");
                        if (sessionLanguageVar)
                        {
                            noTemplate = strings.GetString("STR_NO_TEMPLATE_ASSIGNED", HttpContext.Current.Session["SessionLanguage"].ToString());
                        }
                        ret = ret + noTemplate + seperator;
                    }
                }
                if (entryProp == EntryPropertiesEnum.SHOW_CREATION_DATE && hasViewDatesRights) // Show Create Date 
                {
                    if (!string.IsNullOrEmpty(creationDate))
                    {
                        string createLabel = strings.GetString("STR_CREATION_DATE");
                        if (sessionLanguageVar)
                        {
                            createLabel = strings.GetString("STR_CREATION_DATE", HttpContext.Current.Session["SessionLanguage"].ToString());
                        }
                        ret = ret + createLabel + " " + creationDate + seperator;
                    }
                }
                if (entryProp == EntryPropertiesEnum.SHOW_LAST_MODIFIED && hasViewDatesRights) // Show Last Modified
                {
                    if (!string.IsNullOrEmpty(modifyDate))
                    {
                        string modifyLabel = strings.GetString("STR_COLUMN_TYPE_LASTDATE");
                        if (sessionLanguageVar)
                        {
                            modifyLabel = strings.GetString("STR_COLUMN_TYPE_LASTDATE", HttpContext.Current.Session["SessionLanguage"].ToString());
                        }
                        ret = ret + modifyLabel + " " + modifyDate + seperator;
                    }
                }
                if (entryProp == EntryPropertiesEnum.SHOW_PAGE_COUNT) // Show Page Count
                {
                    var pagesLabel = strings.GetString("STR_PAGES_MAYBE_PLURAL");
                    if (sessionLanguageVar)
                    {
                        pagesLabel = strings.GetString("STR_PAGES_MAYBE_PLURAL", HttpContext.Current.Session["SessionLanguage"].ToString());
                    }
                    if (!string.IsNullOrEmpty(pageCount))
                    {
                        ret = ret + pageCount + " " + pagesLabel + seperator;
                    }
                    else
                    {
                        // A missing page count is shown as 0 pages, so folders and other
                        // non-documents still show the label.
                        ret = ret + "0 " + pagesLabel + seperator;
                    }
                }
                if (entryProp == EntryPropertiesEnum.SHOW_DOCUMENT_SIZE && hasViewDatesRights) // Show Document Size
                {
                    if (!string.IsNullOrEmpty(docSize))
                    {
                        // The size string is parsed as a double and truncated to whole bytes
                        // before formatting. The break ends the loop, so codes listed after
                        // document size are not shown.
                        long docSizeInBytes = (long)Convert.ToDouble(docSize);
                        ret = ret + SearchResultXml.FormatFileSize(docSizeInBytes) + seperator;
                        break;
                    }
                }
            }

            // Remove extra seperator
            if (ret.Length > 0 && ret[ret.Length - 2] == '-')
            {
                // Removes the trailing separator by cutting the last two characters: "Tmpl - 3
                // Pages - " becomes "Tmpl - 3 Pages " with the trailing space kept.
                ret = ret.Substring(0, ret.Length - 2);
            }

            return ret;
        }

        /// <summary>
        /// Reads each DisplayEntry element in file order, records its display mode and options in
        /// the matching fields, and appends one letter per module to order. So order reflects the
        /// file's module sequence.
        /// </summary>
        private SearchResultProperties ReadEntriesFromFile(String filePath)
        {
            var props = new SearchResultProperties();
            String tempString = "";
            List<String> orderList = new List<String>();

            using (XmlReader reader = XmlReader.Create(filePath))
            {
                XPathDocument doc = new XPathDocument(reader);
                XPathNavigator nav = doc.CreateNavigator();

                XPathNodeIterator it = nav.Select("/Weblink.SearchResultsConfig/DisplayEntry");

                while (it.MoveNext())
                {
                    string moduleType = ReadAttribute(it.Current, "ModuleType");
                    // ModuleType and DisplayMode go through Enum.Parse, which throws on unknown
                    // text; that exception reaches GetSearchResultsOptionsFromConfig, which logs
                    // it and falls back to defaults.
                    ModuleTypeEnum moduleTypeEnum = (ModuleTypeEnum)System.Enum.Parse(typeof(ModuleTypeEnum), moduleType);
                    string name = ReadAttribute(it.Current, "Name");
                    string displayMode = ReadAttribute(it.Current, "DisplayMode");
                    DisplayType displayType = (DisplayType)System.Enum.Parse(typeof(DisplayType), displayMode);

                    if (moduleTypeEnum == ModuleTypeEnum.ENTRY_PROPERTIES) //Get entry properties
                    {
                        props.entryDisplayType = displayType;
                        XPathNavigator subNav = it.Current.SelectSingleNode("Options");
                        tempString = ReadAttribute(subNav, "ShowList");
                        // ShowList is a comma-separated list with empty items dropped, so "4,,2"
                        // gives ["4","2"].
                        string[] entryModules = tempString.Split(new Char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                        props.entryProperties = entryModules;
                        orderList.Add("E");
                    }
                    else if (moduleTypeEnum == ModuleTypeEnum.CONTEXT_HITS) //Get context hits
                    {
                        props.contextHitDisplayType = displayType;
                        XPathNavigator subNav = it.Current.SelectSingleNode("Options");
                        int tempVal;
                        string tString = ReadAttribute(subNav, "MaximumListSize");
                        // A non-numeric MaximumListSize leaves the limit at 0.
                        if (int.TryParse(tString, out tempVal))
                        {
                            props.contextHitMaxListSize = tempVal;
                        }
                        orderList.Add("C");
                    }
                    else if (moduleTypeEnum == ModuleTypeEnum.METADATA) //Get metadata properties
                    {
                        props.metadataDisplayType = displayType;
                        XPathNavigator subNav = it.Current.SelectSingleNode("Options");
                        string emptyFieldStr = ReadAttribute(subNav, "ShowEmptyFields");
                        if (!string.IsNullOrEmpty(emptyFieldStr))
                        {
                            // Only the exact text "true" sets the flag; any other non-empty value
                            // clears it, and a missing attribute leaves the default false.
                            if (emptyFieldStr == "true")
                            {
                                props.showEmptyFields = true;
                            }
                            else
                            {
                                props.showEmptyFields = false;
                            }
                        }
                        string displayMetadataListStr = ReadAttribute(subNav, "ShowFieldsAsList");
                        if (!string.IsNullOrEmpty(displayMetadataListStr))
                        {
                            if (displayMetadataListStr == "true")
                            {
                                props.displayMetadataAsList = true;
                            }
                            else
                            {
                                props.displayMetadataAsList = false;
                            }
                        }
                        orderList.Add("M");
                    }
                    else if (moduleTypeEnum == ModuleTypeEnum.THUMBNAILS) //Get thumbnails
                    {
                        props.thumbnailDisplayType = displayType;
                        XPathNavigator subNav = it.Current.SelectSingleNode("Options");
                        int tempVal;
                        string tString = ReadAttribute(subNav, "MaximumListSize");
                        if (int.TryParse(tString, out tempVal))
                        {
                            props.thumbnailMaxListSize = tempVal;
                        }
                        orderList.Add("T");
                    }
                    else if (moduleTypeEnum == ModuleTypeEnum.USER_DEFINED) //Get user defined metadata properties
                    {
                        props.userDefinedDisplay = displayType;
                        XPathNavigator subNav = it.Current.SelectSingleNode("Options");
                        string emptyFieldStr = ReadAttribute(subNav, "ShowEmptyProperties");
                        if (!string.IsNullOrEmpty(emptyFieldStr))
                        {
                            if (emptyFieldStr == "true")
                            {
                                props.showEmptyUserProperties = true;
                            }
                            else
                            {
                                props.showEmptyUserProperties = false;
                            }
                        }
                        string displayMetadataListStr = ReadAttribute(subNav, "ShowPropertiesAsList");
                        if (!string.IsNullOrEmpty(displayMetadataListStr))
                        {
                            if (displayMetadataListStr == "true")
                            {
                                props.displayUserPropsAsList = true;
                            }
                            else
                            {
                                props.displayUserPropsAsList = false;
                            }
                        }
                        orderList.Add("U");
                    }
                }
            }
            props.order = orderList.ToArray();
            return props;
        }

        /// <summary>
        /// Returns an attribute's value, or null when it is absent. The finally moves the navigator
        /// back to its element, which matters because the same navigator is read again for the next
        /// attribute.
        /// </summary>
        private static string ReadAttribute(XPathNavigator node, string attributeName)
        {
            string val;
            if (node.MoveToAttribute(attributeName, ""))
            {
                try { val = node.Value; }
                finally
                {
                    node.MoveToParent();
                }
            }
            else
            {
                return null;
            }
            return val;
        }
        /// <summary>
        /// Removes the RelevanceRanking entry, using the last match. When the site default sort is
        /// relevance, the Name entry is also moved to the front so it becomes the primary sort.
        /// </summary>
        private List<SortColumn> ReplaceRelevanceSortColumn(string defaultSortColumn, List<SortColumn> sortCols)
        {
            string relevance = EntrySorter.GetColumnNameWithSessionLang(SystemColumn.RelevanceRanking, strings);
            string nameString = EntrySorter.GetColumnNameWithSessionLang(SystemColumn.Name, strings);

            int relevanceIndex = -1;
            int nameIndex = -1;
            SortColumn nameColumn = null;

            //find relevance ranking in the sort columns. When found, remove it
            for (int colIndex = 0; colIndex < sortCols.Count(); colIndex++)
            {
                if (sortCols[colIndex].name == SystemColumn.RelevanceRanking.ToString())
                {
                    relevanceIndex = colIndex;
                }
            }

            sortCols.RemoveAt(relevanceIndex);

            //if user or site specific sort column is relevance, move the name column to the front
            if (IsColumnType(defaultSortColumn, SystemColumn.RelevanceRanking))
            {
                for (int colIndex = 0; colIndex < sortCols.Count(); colIndex++)
                {
                    if (sortCols[colIndex].name == SystemColumn.Name.ToString())
                    {
                        nameColumn = sortCols[colIndex];
                        nameIndex = colIndex;
                    }
                }

                sortCols.RemoveAt(nameIndex);
                sortCols.Insert(0, nameColumn);
            }
            return sortCols;
        }

        /// <summary>
        /// Gets the general search options.
        /// </summary>
        [WLWebMethod]
        public string GetGeneralSearchOptions(string repoName)
        {
            // Delegates to the static helper, so the same letters can be computed without a
            // SearchService instance.
            return GetGeneralSearchOptionsHelper(repoName);
        }

        public static string GetGeneralSearchOptionsHelper(string repoName)
        {
            WLVirtualDirectory customSettings;
            WLConfigUtility.WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(repoName)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out customSettings);
            // Maps configured quick search letters to the page's letters: T to D, F to F, A to A,
            // E to N. The output order is always D, F, A, N, so a configuration of "EFT" yields
            // "DFN".
            bool searchByDocumentCheckBox = (customSettings.QuickSearchTypes.IndexOf('T') >= 0);
            bool searchByEntryCheckBox = (customSettings.QuickSearchTypes.IndexOf('E') >= 0);
            bool searchByFullText = (customSettings.QuickSearchTypes.IndexOf('F') >= 0);
            bool searchAcrossObnevio = (customSettings.QuickSearchTypes.IndexOf('A') >= 0);
            string quickSearchTypes = "";

            if (searchByDocumentCheckBox)
            {
                quickSearchTypes += "D";
            }

            if (searchByFullText)
            {
                quickSearchTypes += "F";
            }

            if (searchAcrossObnevio)
            {
                quickSearchTypes += "A";
            }

            if (searchByEntryCheckBox)
            {
                quickSearchTypes += "N";
            }
            return quickSearchTypes;
        }
        #endregion  // Search Results

        /// <summary>
        /// Runs a search.  (This was created so that running the search did not set the return value for results)
        /// </summary>
        /// <param name="searchSyn"></param>
        /// <returns></returns>
        private Obnevio.RepositoryAccess.Search RunSearch(String searchSyn, WLConnection conn)
        {
            // Returns null for an empty syntax, without running anything. Exceptions from creating
            // or starting the search go to the caller.
            Obnevio.RepositoryAccess.Search search = null;

            //running the search so we set the searchIds as the results
            if (!string.IsNullOrEmpty(searchSyn))
            {
                search = SearchHelper.CreateSearchObject(conn.Session, searchSyn);
                search.BeginRun(true);
            }

            return search;
        }

        /// <summary>
        /// Same as the instance overload but can turn off stemming, and it logs and swallows
        /// errors. It returns null if creation failed, or the created search if starting it failed.
        /// </summary>
        private static Obnevio.RepositoryAccess.Search RunSearch(String searchSyn, bool disableStemming, WLConnection conn)
        {
            Obnevio.RepositoryAccess.Search search = null;

            if (!string.IsNullOrEmpty(searchSyn))
            {
                Internationalizer strings = new Internationalizer();
                strings.LoadStrings();
                try
                {
                    search = SearchHelper.CreateSearchObject(conn.Session, searchSyn);
                    if (disableStemming)
                    {
                        search.IsStemmingEnabled = false;
                    }
                    search.BeginRun(true);
                }
                catch (ObnevioRepositoryException e)
                {
                    string errMsg = ObnevioRepositoryExceptions.GetLocalizedMessage(e, strings);
                    Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                }
                catch (Exception e)
                {
                    Logger.WriteLogEntry(e, WLLogLevel.ERROR);
                }
            }
            return search;
        }


        /// <summary>
        /// Checks if a string is the type of a SystemColumn
        /// </summary>
        /// <returns> If the string is the type of a system column</returns>

        private bool IsColumnType(string str, SystemColumn type)
        {
            if (!strings.LoadedStrings())
            {
                strings.LoadStrings();
            }
            return (String.Equals(str, EntrySorter.GetColumnNameWithSessionLang(type, strings), StringComparison.InvariantCultureIgnoreCase))
                || String.Equals(str, "C:" + type.ToString(), StringComparison.InvariantCultureIgnoreCase);
        }


        #region Volumes   
        /// <summary>
        /// Gets the volume data. (All the volumes w/ VolumeRights.Retrieveable)
        /// Note: no longer need this if new search page uses VolumeChooser.
        /// </summary>
        [WLWebMethod]
        public VolumeData getVolumeData(string repoName)
        {
            // Returns only volumes whose effective rights include Retrieveable. On any error the
            // object is returned without volumeData assigned, unlike the other lists, which return
            // partial results.
            var volumeData = new VolumeData();
            var conn = GetConnection(repoName);
            List<string> volumes = new List<string>();
            try
            {
                using (VolumeInfoReader reader = Volume.EnumAll(conn.Session))
                {
                    foreach (VolumeInfo volume in reader)
                    {
                        VolumeRights rights = volume.GetEffectiveRights();
                        if (rights.HasFlag(VolumeRights.Retrieveable))
                        {
                            volumes.Add(volume.Name);
                        }
                    }
                }
            }
            catch (ObnevioRepositoryException lfEx)
            {
                if (LFError.IsDisconnected(lfEx))
                {
                    Logger.WriteLogEntry(lfEx, WLLogLevel.ERROR);
                }
                return volumeData;
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                return volumeData;
            }

            volumeData.volumeData = volumes.ToArray();

            return volumeData;
        }

        #endregion Volumes   

        #region Get Context Hits
        /// <summary>
        /// Format a context hit string for a line with markup
        /// </summary>
        private static string GetFormattedLine(ContextHit hit, string cssClass)
        {
            int offset = hit.Highlight1Offset;
            int length = hit.Highlight1Length;
            int endposition = offset + length;
            int offset2 = hit.Highlight2Offset;
            int length2 = hit.Highlight2Length;
            int endposition2 = offset2 + length2;

            string line = hit.Context;
            bool started = false;
            bool ended = false;

            var s = new StringBuilder();
            for (int i = 0; i < line.Length; i++)
            {
                if (i == offset)
                {
                    started = true;
                    s.Append(string.Format("<span class=\"{0}\">", cssClass));
                }
                else if (i == (offset + length))
                {
                    ended = true;
                    s.Append(string.Format("</span>"));
                }

                // encode only required xml characters
                char ch = line[i];
                switch (ch)
                {
                    case '"':
                        s.Append("&quot;"); break;
                    case '&':
                        s.Append("&amp;"); break;
                    case '<':
                        s.Append("&lt;"); break;
                    case '>':
                        s.Append("&gt;"); break;
                    default:
                        s.Append(ch); break;
                }
            }

            // close it of if we have not ended
            if (started && !ended)
            {
                s.Append(string.Format("</span>"));
            }

            return s.ToString();
        }

        /// <summary>
        /// For a given hit, returns the string the user searched for
        /// </summary>
        private static string GetHighlightString(ContextHit hit)
        {
            int offset = hit.Highlight1Offset;
            int length = hit.Highlight1Length;
            int endposition = offset + length;

            string line = hit.Context;
            return line.Substring(offset, length);
        }

        /// <summary>
        /// Returns the context hits for the given entry and query. This is used to return
        /// context results to the WebLink search and regular folder listing pages.
        /// 
        /// This should be called after a search has been run to populate the in-memory ConnectionCache.
        /// </summary>
        /// <returns>The context listing data.</returns>
        /// <param name="_id">Entry Id</param>
        /// <param name="_search">Query, such as 'word OR word'</param>
        /// <param name="_count">Number of context hits to returN (used for showing a certain  number on a page)</param>
        /// <param name="_start">The starting context hit to return</param>
        public static ContextHitListingDatum GetContextHitListing(WLConnection conn, int _id, string _search, int _count, int _start)
        {
            int count = _count;
            if (count <= 0)
            {
                count = 100;
            }

            int start = _start;
            if (start <= 0)
            {
                start = 1;
            }

            //search within a specific entry id
            String operativeSearch = string.Format("{{LF:id = {1}}} & {{LF:Basic ~=\"{0}\", option=\"DALT\"}}", _search.Replace("\"", "\"\""), _id);

            //This operative search will have ran already before and as a result, it is already in the list in connection cache

            UserSettings userSettings = conn.SettingsCache.GetUserSettings(conn);

            //using a search that has ran already, we get the result listing
            // note: The search syntax looks similar to a regular quick search, but it's using the 'DALT' option that causes it
            // to use the document scanning. Normally the quick search behavior is that contexthits are pre-built. Once searches
            // can be ran asynchronously, it will probably enable the 'DALT' option by default since that's a better user experience.
            Search search = RunSearch(operativeSearch, true, conn); //disable stemming

            ContextHitListingDatum retVal = new ContextHitListingDatum();

            // prepare context hit listing
            ContextHitListing hitListing = null;
            try
            {
                int firstHit = _start == 1 ? _count : 1;
                // A null search from RunSearch's swallowed errors, or any other failure, is logged
                // at DEBUG and rethrown to the caller.
                hitListing = search.GetContextHitListing(_id, firstHit);
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.DEBUG);
                throw e;
            }

            try
            {
                var userStrings = new Internationalizer();
                userStrings.LoadedStrings();

                //check that the start and count params are sane
                int totalHits = hitListing.RowCount;
                int returnedHits = count;
                // The window is clamped to the total. For example, 7 hits with start 5 and count
                // 100 gives endHits 7 and 3 returned hits.
                int endHits = start + returnedHits - 1;
                if (endHits > totalHits)
                {
                    endHits = totalHits;
                    returnedHits = endHits - start + 1;
                }

                retVal.start = start;
                retVal.count = returnedHits;
                retVal.total = totalHits;
                // The default highlight color is rgb(0,197,75). A user color is used verbatim;
                // otherwise the global "rgb(r,g,b)" text is parsed between its parentheses. On a
                // parse failure, components already parsed are kept and the rest stay at the
                // defaults.
                int red = 0, green = 197, blue = 75;
                string col = string.Format("rgb({0},{1},{2})", red, green, blue);

                try
                {
                    if (!string.IsNullOrEmpty(userSettings.ImageSearchHitColor))
                    {
                        col = userSettings.ImageSearchHitColor;
                    }
                    else
                    {
                        string strColor = GlobalUserSettings.GetImageSearchHitColor(conn);
                        int indexOfFirstParan = strColor.IndexOf("(") + 1;
                        int indexOfSecondParan = strColor.IndexOf(")");
                        string[] splitParams = strColor.Substring(indexOfFirstParan, indexOfSecondParan - indexOfFirstParan).Split(new char[] { ',' });
                        red = int.Parse(splitParams[0]);
                        green = int.Parse(splitParams[1]);
                        blue = int.Parse(splitParams[2]);
                        col = string.Format("rgb({0},{1},{2})", red, green, blue);
                    }
                }
                catch
                {
                    col = string.Format("rgb({0},{1},{2})", red, green, blue);
                }

                retVal.hitColor = col;

                // populate the retVal object
                retVal.result = new ContextHitDatum[returnedHits];
                if (returnedHits > 0)
                {
                    // Hit numbers run from start to endHits inclusive, and each is stored at index
                    // i - start. A hit that fails to load gets an error span holding the exception
                    // message, and the loop continues.
                    for (int i = start; i <= endHits; i++)
                    {
                        ContextHitDatum cur = new ContextHitDatum();
                        ContextHit hit = null;
                        try
                        {
                            hit = hitListing.GetContextHit(i);
                        }
                        catch (Exception e)
                        {
                            retVal.result[i - start] = cur;
                            cur.context = "<span class=\"ContextErrorText\">" + e.Message + "</span>";
                            continue;
                        }

                        // Edoc hits are shown as a count in the localized format; other hits get
                        // the marked-up line and the plain highlight text.
                        if (hit.EdocHitCount > 0) //entire result is edoc hit text
                        {
                            cur.context = string.Format(userStrings.GetString("EDOC_CONTEXT_HIT_FORMAT"), hit.EdocHitCount);
                        }
                        else //special case if multiple context hits
                        {
                            cur.context = GetFormattedLine(hit, "ContextHit"); //wrap in markup
                            cur.highlight = GetHighlightString(hit);
                        }

                        //capture comment hit details
                        cur.pagenum = hit.PageNumber;
                        cur.annotid = hit.AnnotationId;
                        cur.type = (int)hit.HitType;
                        cur.fieldName = hit.FieldName;
                        retVal.result[i - start] = cur;

                        ContextHitLocation hitData = new ContextHitLocation();
                        hitData.offsetlineonpage = hit.PageOffset;
                        hitData.offsetwordonline = hit.Highlight1Offset;
                        hitData.wordlength = hit.Highlight1Length;

                        // Page positions are attached only to page-text hits; other hit types get
                        // null hitdata.
                        if (hit.HitType == HitType.PageData)
                        {
                            cur.hitdata = hitData;
                        }
                        else
                        {
                            cur.hitdata = null;
                        }
                    } //foreach page data
                } //returnedHits >0
                return retVal;
            }
            finally
            {
                // The hit listing is disposed even when building the result throws.
                if (hitListing != null)
                {
                    hitListing.Dispose();
                }
            }
        }
        #endregion Get context hits
    }
}
