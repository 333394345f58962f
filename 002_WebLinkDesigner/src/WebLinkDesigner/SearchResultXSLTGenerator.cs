/*
 * Produces the XSLT for search results from a stored outline by replacing marker strings with
 * markup built from the DisplayEntry settings. It can also render a preview page by running that
 * XSLT over sample search results. GenerateXSLT fills the head, body style, script include, module
 * list, and the entry-properties, user-properties and fields templates. GenerateHTML asks for the
 * preview outline, transforms localized sample XML with it through Transform, and then fills the
 * base URL, CSS, jQuery and inline style markers in the resulting HTML. The standalone flag chosen
 * at construction decides whether the head, padding and script include are emitted.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.IO;
using WLConfigUtility;
using WLWebDesigner;

namespace WebLinkDesigner
{
    class SearchResultXSLTGenerator
    {
        /// <summary>
        /// Each generator keeps the standalone mode it was constructed with.
        /// </summary>
        private bool m_standalone;

        public SearchResultXSLTGenerator(bool standalone)
        {
            m_standalone = standalone;
        }

        /// <summary>
        /// The preview flag picks the preview outline over the normal one. When the generator is
        /// not standalone, the head, body style and script include markers are replaced with empty
        /// strings, so those markers simply disappear.
        /// </summary>
        public string GenerateXSLT(DisplayEntry[] settings, string cssFile, bool preview)
        {
            string xslt = preview ? WLWebDesigner.Resources.PreviewOutline : WLWebDesigner.Resources.Outline;
            string head = "";
            string bodyStyle = "";
            string jqueryInclude = "";

            string modulesPlaceholder = "";
            string entryPropertiesPlaceholder = "";
            string userFieldPlaceholder = "";
            string fieldsPlaceholder = "";        

            if (m_standalone)
            {
                // cssFile is placed into the href attribute as given, inside single quotes.
                head = @"<head><link href='" + cssFile + "' type='text/css' rel='stylesheet' /></head>";
                bodyStyle = @"style='padding: 0px 15px;'";
                jqueryInclude = @"<script src='jQueryFX.res.js' />";                
            }

            //Get modules
            modulesPlaceholder = GenerateAllModulesString(settings);
            
            //Get properties module
            entryPropertiesPlaceholder = GetEntryPropertiesSection(FindDisplayEntryForType(settings, ModuleTypeEnum.ENTRY_PROPERTIES));            
            // Each template section uses the first entry of its module type; when no entry of that
            // type exists, the section is replaced with an empty string.
            userFieldPlaceholder = GetUserPropertiesSection(FindDisplayEntryForType(settings, ModuleTypeEnum.USER_DEFINED));
            fieldsPlaceholder = GetFieldsSection(FindDisplayEntryForType(settings, ModuleTypeEnum.METADATA));

            // The replacements run in this order over the growing string. A marker that appears
            // inside text inserted by an earlier step is filled by a later step, but not the other
            // way round. A marker absent from the outline leaves the text unchanged.
            return xslt.Replace("##HEAD_PLACEHOLDER##", head)
                .Replace("##BODY_STYLE_PLACEHOLDER##", bodyStyle)
                .Replace("##JQUERY_INCLUDE_PLACEHODLER##", jqueryInclude)
                .Replace("##MODULES_PLACEHOLDER##", modulesPlaceholder)
                .Replace("##ENTRY_PROPERTIES_TEMPLATE_PLACEHOLDER##", entryPropertiesPlaceholder)
                .Replace("##USER_PROPERTIES_TEMPLATE_PLACEHOLDER##", userFieldPlaceholder)
                .Replace("##FIELDS_SECTION_PLACEHOLDER##", fieldsPlaceholder);
        }

        /// <summary>
        /// Always renders the preview outline; the markers replaced below are filled in the
        /// transformed HTML rather than in the XSLT.
        /// </summary>
        public string GenerateHTML(DisplayEntry[] settings, CustomizationHelper customizationHelper)
        {
            string cssFile = customizationHelper.GetWebLinkStylesCssSrc();
            TextReader reader = new StringReader(GenerateXSLT(settings, cssFile, true));

            var xsltStream = SearchResultXSLTGenerator.GetSampleXMLStream();

            System.Text.StringBuilder sb = Transform.xmlStream2html(xsltStream, reader);

            // The leading space in the search text is replaced too, so the base URL takes the
            // place of both the space and the marker.
            sb.Replace(" ##BASE_PLACEHOLDER##", customizationHelper.BaseUrl);
            sb.Replace("##CUSTOM_CSS_URL_PLACEHOLDER##", cssFile);
            sb.Replace("##JQUERY_FILE_PLACEHOLDER##", customizationHelper.JQueryUrl);

            string cssText = "";
            try {
                // MapPath needs a current HTTP request. Outside a request, or if the stylesheet
                // file cannot be read, the exception is logged and ##STYLE_PLACEHOLDER## stays in
                // the returned HTML.
                cssText = File.ReadAllText(System.Web.HttpContext.Current.Server.MapPath("~/WebLinkStyles.css"), Encoding.UTF8);
                cssText = cssText + customizationHelper.GetFontStyleCss();
                sb.Replace("##STYLE_PLACEHOLDER##", cssText);
            }
            catch (Exception e) {
                Logger.WriteLogEntry(e, WLLogLevel.Error);
            }
            
            return sb.ToString();
        }

        private static MemoryStream GetSampleXMLStream()
        {
            // The sample results are loaded from resources with their translation marker filled,
            // then encoded as UTF-8 bytes for the XML reader.
            string xml = WLWebDesigner.Resources.SampleSearchResults;
            xml = xml.Replace("##TRANSLATIONS_PLACEHOLDER##", GetLocalizedXMLTranslatedStrings());
            return new MemoryStream(Encoding.UTF8.GetBytes(xml));
        }

        private static string GetLocalizedXMLTranslatedStrings()
        {
            // Each line is one Entry element with a fixed Key and the matching Strings value,
            // which is inserted into the Value attribute unchanged.
            StringBuilder sb = new StringBuilder();
            sb.AppendLine(string.Format("<Entry Key=\"RESULTS\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_RESULTS));
            sb.AppendLine(string.Format("<Entry Key=\"OF\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_OF));
            sb.AppendLine(string.Format("<Entry Key=\"NO_RESULTS_FOUND\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_NO_RESULTS_FOUND));
            sb.AppendLine(string.Format("<Entry Key=\"FOR\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_FOR));
            sb.AppendLine(string.Format("<Entry Key=\"PAGE\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_PAGE));
            sb.AppendLine(string.Format("<Entry Key=\"SHOW_MORE_TEXT\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_SHOW_MORE_TEXT));
            sb.AppendLine(string.Format("<Entry Key=\"SHOW_LESS_TEXT\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_SHOW_LESS_TEXT));
            sb.AppendLine(string.Format("<Entry Key=\"PREVIOUS_SET\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_PREVIOUS_SET));
            sb.AppendLine(string.Format("<Entry Key=\"NEXT_SET\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_NEXT_SET));
            sb.AppendLine(string.Format("<Entry Key=\"FIRST_SET\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_FIRST_SET));
            sb.AppendLine(string.Format("<Entry Key=\"LAST_SET\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_LAST_SET));
            sb.AppendLine(string.Format("<Entry Key=\"CreationDate\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_COL_CREATEDATE));
            sb.AppendLine(string.Format("<Entry Key=\"LastModified\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_COL_LASTDATE));
            sb.AppendLine(string.Format("<Entry Key=\"PageCount\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_COL_NUMPAGES));
            sb.AppendLine(string.Format("<Entry Key=\"ElecFileSize\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_COL_ELECSIZE));
            sb.AppendLine(string.Format("<Entry Key=\"TemplateName\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_COL_TEMPLATENAME));
            sb.AppendLine(string.Format("<Entry Key=\"NO_TEMPLATE_ASSIGNED\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_NO_TEMPLATE_ASSIGNED));
            sb.AppendLine(string.Format("<Entry Key=\"ENTRY_HAS_NO_PAGES\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_ENTRY_HAS_NO_PAGES));
            sb.AppendLine(string.Format("<Entry Key=\"CREATED\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_CREATED));
            sb.AppendLine(string.Format("<Entry Key=\"LAST_MODIFIED\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_LAST_MODIFIED));
            sb.AppendLine(string.Format("<Entry Key=\"PAGE_S\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_PAGE_S));
            sb.AppendLine(string.Format("<Entry Key=\"NO_FIELDS_SET\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_NO_FIELDS_SET));
            sb.AppendLine(string.Format("<Entry Key=\"TAGS\" Value=\"{0}\" />", Strings.STR_SEARCH_RESULTS_XML_TAGS));
            sb.AppendLine(string.Format("<Entry Key=\"FIELDS\" Value=\"{0}\" />", Strings.STR_SEARCH_FIELDS));
            return sb.ToString();
        }

        /// <summary>
        /// This is a linear scan in array order: the first entry of the type wins, later ones are
        /// ignored, and null means there is none.
        /// </summary>
        private DisplayEntry FindDisplayEntryForType(DisplayEntry[] settings, ModuleTypeEnum type) {
            foreach (DisplayEntry setting in settings) {
                if (setting.moduleType == type) {
                    return setting;
                }
            }
            return null;
        }

        private string GetEntryPropertiesSection(DisplayEntry setting)
        {
            if (setting == null)
            {
                return "";
            }

            // options must be a Dictionary<string, object> here, because the cast throws for a
            // typed options object.
            EntryPropertiesDisplayEntryOptions options = new EntryPropertiesDisplayEntryOptions((Dictionary<string, object>)setting.options);

            // An entry set to SHOW_NONE or with an empty ShowList contributes no properties
            // template.
            if (setting == null || setting.displayMode == DisplayTypeEnum.SHOW_NONE || String.IsNullOrEmpty(options.ShowList))
            {
                return "";
            }

            string result = WLWebDesigner.Resources.PropertiesSection;

            List<string> statements = new List<string>();
            string showList = options.ShowList;
            // Each comma-separated item is parsed as an integer. Text that is not a number throws
            // FormatException, and numbers other than 0 to 4 are skipped.
            foreach (string setting_ in showList.Split(','))
            {
                switch (Convert.ToInt32(setting_))
                {
                    case 4:
                        statements.Add("@ColumnType=\"TemplateName\"");
                        break;
                    case 2:
                        statements.Add("@ColumnType=\"CreationDate\"");
                        break;
                    case 3:
                        statements.Add("@ColumnType=\"LastModified\"");
                        break;
                    case 0:
                        statements.Add("@ColumnType=\"PageCount\"");
                        break;
                    case 1:
                        statements.Add("@ColumnType=\"ElecFileSize\"");
                        break;
                }
            }

            // With the default list "4,3,0,1", the condition becomes [.!="" and
            // (@ColumnType="TemplateName" or @ColumnType="LastModified" or @ColumnType="PageCount"
            // or @ColumnType="ElecFileSize")], which keeps only non-empty columns of the chosen
            // types.
            string condition = string.Format("[.!=\"\" and ({0})]", string.Join(" or ", statements.ToArray()));            
            result = result.Replace("##CONDITION_PLACEHOLDER##", condition);

            return result;
        }

        private string GetUserPropertiesSection(DisplayEntry setting)
        {
            if (setting == null)
            {
                return "";
            }

            UserPropertiesDisplayEntryOptions options = new UserPropertiesDisplayEntryOptions((Dictionary<string, object>)setting.options);

            if (setting == null || setting.displayMode == DisplayTypeEnum.SHOW_NONE)
            {
                return "";
            }

            // When ShowEmptyProperties is false, the [.!=""] predicate is added so empty values
            // are dropped; when it is true, there is no filter. ShowPropertiesAsList puts each
            // value on its own line with <br />. Otherwise the values are spaced by an xsl:text
            // whose escaped &amp;#160; becomes &#160; in the stylesheet and, with output escaping
            // off, four non-breaking spaces in the HTML.
            return WLWebDesigner.Resources.UserFieldSection.Replace(@"##CONDITION_PLACEHOLDER##", 
                    options.ShowEmptyProperties ? "" : "[.!=\"\"]")
                .Replace("##SEPARATOR_PLACEHOLDER##", options.ShowPropertiesAsList ? 
                    "<br />" : "<xsl:text disable-output-escaping=\"yes\">&amp;#160;&amp;#160;&amp;#160;&amp;#160;</xsl:text>");
        }

        private string GetFieldsSection(DisplayEntry setting)
        {
            if (setting == null)
            {
                return "";
            }

            MetadataDisplayEntryOptions options = new MetadataDisplayEntryOptions((Dictionary<string, object>)setting.options);
            
            if (setting == null || setting.displayMode == DisplayTypeEnum.SHOW_NONE)
            {
                return "";
            }
            // Follows the same rules as the user-properties section, driven by ShowEmptyFields and
            // ShowFieldsAsList and applied to the fields template.
            return WLWebDesigner.Resources.FieldSection.Replace(@"##CONDITION_PLACEHOLDER##", options.ShowEmptyFields ? "" : "[.!=\"\"]")
                .Replace(@"##SEPARATOR_PLACEHOLDER##", options.ShowFieldsAsList ? "<br />" : "<xsl:text disable-output-escaping=\"yes\">&amp;#160;&amp;#160;&amp;#160;&amp;#160;</xsl:text>");
        }

        /// <summary>
        /// For example, [METADATA minimized, THUMBNAILS always] yields the thumbnails module, then
        /// the toggle link, then the metadata module with the slideable class. SHOW_NONE entries
        /// produce no module, and the toggle link appears only when some entry is minimized.
        /// </summary>
        private string GenerateAllModulesString(DisplayEntry[] settings)
        {
            StringBuilder sb = new StringBuilder();
            this.AddModules(sb, settings, DisplayTypeEnum.SHOW_ALWAYS);
            if (HasMinimizedElement(settings))
            {
                sb.Append(WLWebDesigner.Resources.ToggleLink);
                this.AddModules(sb, settings, DisplayTypeEnum.SHOW_MINIMIZED);
            }
            return sb.ToString();
        }

        private bool HasMinimizedElement(DisplayEntry[] settings)
        {
            bool retval = false;
            foreach (DisplayEntry entry in settings)
            {
                if (entry.displayMode == DisplayTypeEnum.SHOW_MINIMIZED)
                {
                    retval = true;
                    break;
                }
            }
            return retval;
        }

        /// <summary>
        /// Within one display mode, modules follow array order, and a module type outside the
        /// switch adds nothing.
        /// </summary>
        private void AddModules(StringBuilder sb, DisplayEntry[] settings, DisplayTypeEnum displayMode)
        {
            foreach (DisplayEntry setting in settings)
            {
                if (setting.displayMode == displayMode)
                {                    
                    // Only the minimized group gets the slideable class; the always-shown group
                    // gets an empty class.
                    string extraClass = displayMode == DisplayTypeEnum.SHOW_MINIMIZED ? "slideable" : "";                    
                    switch (setting.moduleType)
                    {
                        case ModuleTypeEnum.CONTEXT_HITS:
                            sb.Append(WLWebDesigner.Resources.ContextHitsModule.Replace("##CLASS_PLACEHOLDER##", extraClass));
                            break;
                        case ModuleTypeEnum.THUMBNAILS:
                            sb.Append(WLWebDesigner.Resources.ThumbnailsModule.Replace("##CLASS_PLACEHOLDER##", extraClass));
                            break;
                        case ModuleTypeEnum.METADATA:
                            sb.Append(WLWebDesigner.Resources.MetadataModule.Replace("##CLASS_PLACEHOLDER##", extraClass));
                            break;
                        case ModuleTypeEnum.ENTRY_PROPERTIES:
                            sb.Append(WLWebDesigner.Resources.PropertiesModule.Replace("##CLASS_PLACEHOLDER##", extraClass));
                            break;
                        case ModuleTypeEnum.USER_DEFINED:
                            sb.Append(WLWebDesigner.Resources.UserFieldModule.Replace("##CLASS_PLACEHOLDER##", extraClass));
                            break;
                    }
                }
            }
        }

    }
}
